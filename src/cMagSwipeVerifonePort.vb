Imports System.Threading
Imports System.Net
Imports System.Net.Sockets

Public Class cMagSwipeVerifonePort
    'The Class Provides A TCP Connect to The Sale Service Process
    'Verifone IP is 127.0.0.1:25000 for Sale Data
    'Verifone IP is 127.0.0.1:25001 for Progress Data

    'Store The IP Address And Port
    Private m_szAppPath As String = String.Empty
    ''' <summary>
    ''' Both sockets are created through cTCPConnect's ByRef parameter and set to Nothing by
    ''' ClosePortProc.
    ''' </summary>
    Private m_objTransactionSocket As Socket = Nothing   'Socket For The Sale Data
    Private m_objProgressSocket As Socket = Nothing      'Socket For The Progress Data
    Private m_iTransactionPort As Integer = 25000
    Private m_iProgressPort As Integer = 25001
    Private m_objReadThread As Thread = Nothing
    Private m_objProgressThread As Thread = Nothing
    Private m_bClosePortActionTime As Date              'When Flag Enabled Above Threads Stop, No Event Is Raised - See Public Close Port
    Private m_szLastProgressMsg As String = String.Empty
    Private m_bReadRunning As Boolean = False
    Private m_bProgressRunning As Boolean = False
    ''' <summary>
    ''' This is the default used by GetReply when it is called with iTimeOutSecs below 1.
    ''' </summary>
    Private TIMEOUT_SECONDS As Integer = 10  'How Long Api Will Wait For A Reply

    'This V Important!
    Private Shared m_objPortLock As New Object  'When We Are Manipulating The TCP Socket, We Do Not Want Other Thread To Interupt

    Private m_bGotAck As Boolean = False                 'Did The Device Reply With ACK On Listen?
    Private m_szTitle As String
    Private m_szBody As String
    Private m_szFooter As String

    Public Class cTCPConnect
        'Class Used For Achieving Connect With TimeOut

        'Note - on payware we tested connecting to a none existing ip address - what the code used to do (was to use threads)
        'was to connect on a thread and leave the thread running but neutered the main thread... This ended up with us having
        'many many zombie threads running...

        'To overcome this use a AutoResetEvent - Class allows multiple threads to communicate with each other by blocking or releasing threads

        'This code attempts to connect to the ip/port within iTimeoutSeconds.
        Private m_objSocket As Socket = Nothing
        Private m_iTimeoutSeconds As Integer = 0
        Private m_objWaitHandle As Threading.AutoResetEvent
        Private m_bConnected As Boolean
        Private m_bTimeout As Boolean
        Private m_szError As String = String.Empty
        Private m_szIP As String = String.Empty
        Private m_iPort As Integer = 0

        ''' <summary>
        ''' objSocket is ByRef. A socket created here is written back to the caller's variable,
        ''' which is how PortConnect's field receives the new connection.
        ''' </summary>
        Public Sub New(ByRef objSocket As Socket, iTimeoutSeconds As Integer, szIP As String, iPort As Integer)
            If objSocket Is Nothing Then
                Try
                    objSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                Catch ex As Exception
                    m_szError = ex.Message
                    objSocket = Nothing
                End Try
            End If
            m_objSocket = objSocket
            m_szIP = szIP
            m_iPort = iPort
            m_iTimeoutSeconds = iTimeoutSeconds
            m_bConnected = False
            m_objWaitHandle = New Threading.AutoResetEvent(False)
            m_szError = String.Empty
            ' Example: 0 gives 3 seconds and 500 gives 5 seconds. Values above 200 drop to 5, not
            ' to 200.
            If m_iTimeoutSeconds < 1 Then
                m_iTimeoutSeconds = 3
            End If
            If m_iTimeoutSeconds > 200 Then
                m_iTimeoutSeconds = 5
            End If
        End Sub

        Public Function Connect() As Boolean
            'This Will Call Will Block Until The Callback Is Complete Or The Timeout Has Occured.
            'Note - If The Connect Succeeds, The Socket Is Left Connected For The Application To Use
            Dim objIAsyncCall As IAsyncResult = Nothing
            Dim bTimeout As Boolean
            Dim objEndPoint As Net.IPEndPoint = Nothing

            If Not m_objSocket Is Nothing Then
                'To Get Async
                Try
                    Dim objIPAddress As IPAddress = IPAddress.Parse(m_szIP)
                    objEndPoint = New System.Net.IPEndPoint(objIPAddress, m_iPort)
                Catch ex As Exception
                    objEndPoint = Nothing
                    bTimeout = True
                    m_szError = "Failed To Parse IP: " & ex.Message
                End Try
                If Not objEndPoint Is Nothing Then
                    Try
                        ' The socket is passed as the async state and read back in the callback.
                        objIAsyncCall = m_objSocket.BeginConnect(objEndPoint, AddressOf ConnectCompletedWithTimeout, m_objSocket)
                    Catch
                    End Try
                    If Not objIAsyncCall Is Nothing Then
                        Try
                            ' The timeout is in milliseconds. Example: 5 seconds waits 5000 ms for
                            ' the callback's Set.
                            bTimeout = Not m_objWaitHandle.WaitOne(m_iTimeoutSeconds * 1000, False)
                        Catch ex As Exception
                            bTimeout = True
                            m_szError = ex.Message
                        End Try
                        If bTimeout = False Then
                            Threading.Thread.Sleep(20)
                        Else
                            m_bTimeout = True
                        End If
                    End If
                End If
            End If

            'Close The Auto Reset
            If Not m_objWaitHandle Is Nothing Then
                Try
                    ' The handle is closed on every path, so one cTCPConnect serves a single
                    ' Connect call.
                    m_objWaitHandle.Close()
                Catch
                End Try
            End If
            Return m_bConnected
        End Function

        Protected Sub ConnectCompletedWithTimeout(iResult As IAsyncResult)
            'Call Back Sub
            Dim objSocket As Socket = Nothing
            Dim bOK As Boolean

            Try
                objSocket = CType(iResult.AsyncState, Socket)
                If Not objSocket Is Nothing Then
                    Try
                        objSocket.EndConnect(iResult)
                    Catch ex As Exception
                        m_szError = ex.Message
                    End Try
                    Try
                        m_bConnected = objSocket.Connected
                    Catch ex As Exception
                        m_szError = ex.Message
                    End Try
                Else
                    m_szError = "No Socket On Callback"
                End If
            Catch ex As Exception
                m_szError = ex.Message
            End Try
            bOK = m_bConnected
            ' When Connect has already timed out it closes the wait handle, so Set is skipped
            ' here. The Try covers a callback that completes while that close is happening.
            If m_bTimeout = True Then
            Else
                Try
                    m_objWaitHandle.Set()
                Catch
                End Try
            End If
            'Intentionally Leave Socket Connected if Connect OK
            'Next Thing We Do Is Read Or Write
        End Sub
    End Class

    Public Class MagSwipeEventArgs
        'Class Passed By Service To App/Events
        Inherits EventArgs
        Private m_szCardNo As String
        Public ReadOnly Property CardString() As String
            Get
                If m_szCardNo Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szCardNo
                End If
            End Get
        End Property

        Public Sub New(szCardNo As String)
            m_szCardNo = szCardNo
        End Sub

    End Class

    Public Class ProgressMessageEventArgs
        'Progress Message Class Passed To The App/Events
        Inherits EventArgs
        Private m_szMessage As String
        Public ReadOnly Property MessageString() As String
            Get
                If m_szMessage Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szMessage
                End If
            End Get
        End Property

        Public Sub New(szMessage As String)
            m_szMessage = szMessage
        End Sub

    End Class

    Public Class cPortResult
        'Used By The Service To Store The Port/Error ..: Method Returns These To The App
        Public m_bOK As Boolean = False
        Public m_szError As String = String.Empty

    End Class

#Region "Events"
    Public Event OnCardDataRecieved(sender As Object, e As MagSwipeEventArgs)
    Public Event OnPedCancelPressed(sender As Object, e As EventArgs)
    Public Event OnPedTimeout(sender As Object, e As EventArgs)
    Public Event OnProgressMessageRecieved(sender As Object, e As ProgressMessageEventArgs)

#End Region


#Region "Public Methods"
    Public Sub OpenPort(szTitle As String, szBody As String, szFooter As String, szAppPath As String)
        'Don't Start Threads Multiple Times
        'This Should Be Called Once at App Load: For And App Instance

        'if OK, Activate The Threads

        m_bClosePortActionTime = Nothing
        m_szTitle = szTitle
        m_szAppPath = szAppPath
        m_szBody = szBody
        m_szFooter = szFooter

        ' Each thread starts only if it is not already running. A second call while running only
        ' replaces the stored texts and path.
        If m_objProgressThread Is Nothing Then
            m_bProgressRunning = True
            m_objProgressThread = New Thread(AddressOf GetProgressData)
            m_objProgressThread.Name = "VerifoneMag_GetProgressData"
            m_objProgressThread.Start()
        End If
        If m_objReadThread Is Nothing Then
            m_bReadRunning = True
            m_objReadThread = New Thread(AddressOf GetResponseData)
            m_objReadThread.Name = "VerifoneMag_GetResponseData"
            m_objReadThread.Start()
        End If

    End Sub

    Public Function GetMsrData() As cMSRResult
        Return New cMSRResult
    End Function

#End Region

#Region "Close Down"
    Public Class cTCPReply
        Public m_eStatus As enumStatusTypes
        Public Enum enumStatusTypes
            PACKETOK = 0
            TIMEOUT = 1
            EXCEPTION = 2
            NOTCONNECTED = 3
            SESSIONTERMINATED = 4
            PACKETOVERLOAD = 5
            DISCONNECTED = 6
        End Enum
        ''' <summary>
        ''' The getter never returns Nothing, so callers can use ReplyString.Length directly.
        ''' </summary>
        Private m_szReplyString As String
        Public Property ReplyString() As String
            Set(value As String)
                m_szReplyString = value
            End Set
            Get
                If m_szReplyString Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szReplyString
                End If
            End Get
        End Property

        Public m_lBytesRecieved As Long

    End Class

    Public Function GetReply(ByRef objSocket As Socket, iMaxBytes As Integer, szEndMarker As String, Optional iTimeOutSecs As Integer = 0) As cTCPReply
        'This Blocks Until iTimeOutSecs Seconds Have Elapsed.
        'We Return When Either
        'Time Elapsed
        'We've Count The Expected (iMaxBytes) OR
        'We Match The End Marker.

        Dim iSleepBeforeReply As Integer = 100

        Dim objRecieve As New cTCPReply
        Dim lExpectedBytes As Long = 0
        Dim bBuffer() As Byte = Nothing
        If objSocket Is Nothing Then
            objRecieve.m_eStatus = cTCPReply.enumStatusTypes.DISCONNECTED
            Return objRecieve
        End If
        ' With iMaxBytes 0, each Receive is sized to the socket's receive buffer. Example: an 8192
        ' byte option gives 8192 byte reads.
        If iMaxBytes = 0 Then
            'We Won't Block Until We Get N Bytes
            Try
                lExpectedBytes = objSocket.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer)
            Catch ex As Exception
                lExpectedBytes = 0
            End Try
        Else
            lExpectedBytes = iMaxBytes
        End If
        If lExpectedBytes < 1 Then
            objRecieve.m_eStatus = cTCPReply.enumStatusTypes.DISCONNECTED
            Return objRecieve
        End If
        Dim bTempBuffer(lExpectedBytes - 1) As Byte
        If iTimeOutSecs < 1 Then
            iTimeOutSecs = TIMEOUT_SECONDS
        End If
        ' A fixed 200 ms pause is added to every call before the first poll.
        Thread.Sleep(200)

        Do
            If Connected(objSocket) = False Then
                objRecieve.m_eStatus = cTCPReply.enumStatusTypes.DISCONNECTED
                Return objRecieve
            End If
            ' The deadline restarts on every outer pass. When data trickles in, the total wait can
            ' exceed iTimeOutSecs.
            Dim dtEndTime As Date = Date.Now.AddSeconds(iTimeOutSecs)
            Do While Available(objSocket) < 1
                If TimerNowDue(dtEndTime, iTimeOutSecs) = True Then
                    Exit Do
                Else
                    If Connected(objSocket) = False Then
                        objRecieve.m_eStatus = cTCPReply.enumStatusTypes.DISCONNECTED
                        Return objRecieve
                    End If
                    If Available(objSocket) < 1 Then
                        Thread.Sleep(iSleepBeforeReply)
                    Else
                        Exit Do
                    End If
                End If
            Loop
            Dim lRead As Long = -1

            ' On TIMEOUT, ReplyString still holds whatever earlier passes accumulated.
            If Available(objSocket) < 1 Then
                objRecieve.m_eStatus = cTCPReply.enumStatusTypes.TIMEOUT
                Return objRecieve
            Else
                bTempBuffer.Initialize()

                Try
                    lRead = objSocket.Receive(bTempBuffer, 0, bTempBuffer.Length, SocketFlags.None)
                Catch ex As Exception
                    lRead = -1
                    objRecieve.m_eStatus = cTCPReply.enumStatusTypes.EXCEPTION
                    Return objRecieve
                End Try

                If lRead <> -1 Then  '-1 means read failed

                    objRecieve.m_lBytesRecieved += lRead

                    AddToArray(bTempBuffer, bBuffer, lRead)

                    ' The whole accumulated buffer is decoded again on each pass, using the system
                    ' ANSI code page (Encoding.Default).
                    objRecieve.ReplyString = System.Text.Encoding.Default.GetString(bBuffer, 0, bBuffer.Length)

                    If szEndMarker.Length > 0 Then
                        'Caller Is Expecting An End Marker
                        Dim cEndMarker As Char() = szEndMarker.ToCharArray()

                        Dim bEqual As Boolean = False
                        ' bEqual becomes True on any mismatch, so False after the loop means the
                        ' tail matches. Example: with reply "AB|" and marker "|", the search
                        ' starts at index 2.
                        Dim lStartSearchPosn As Integer = objRecieve.ReplyString.Length - szEndMarker.Length                  'look at the last chars not the whole string
                        Dim cBody As Char() = objRecieve.ReplyString.ToCharArray()

                        ' A reply shorter than the marker cannot end with it, so reading
                        ' continues.
                        If lStartSearchPosn < 0 Then
                            Continue Do
                        Else

                            For i As Integer = 0 To cEndMarker.Length - 1
                                If Asc(cEndMarker(i)) <> Asc(cBody(lStartSearchPosn)) Then bEqual = True
                                lStartSearchPosn += 1
                            Next
                        End If

                        If bEqual = False Then
                            'We Have The End Marker
                            objRecieve.m_eStatus = cTCPReply.enumStatusTypes.PACKETOK
                            Exit Do
                        Else
                            'We Didn't Get It- So Carry On
                        End If
                    Else
                        ' Example: GetReply(socket, 1, "", 4) allocates a 1 byte buffer, reads one
                        ' byte and returns PACKETOK. That is how the single ACK is read.
                        If iMaxBytes > 0 Then
                            'Caller Is Looking For n Characters
                            If Not bBuffer Is Nothing AndAlso bBuffer.Length >= iMaxBytes Then
                                objRecieve.m_eStatus = cTCPReply.enumStatusTypes.PACKETOK
                                Exit Do
                            End If
                        End If
                        'No More Data Waiting, So Return What We Have
                        If Available(objSocket) < 1 Then
                            objRecieve.m_eStatus = cTCPReply.enumStatusTypes.PACKETOK
                            Exit Do
                        End If
                    End If
                End If

            End If
        Loop

        Return objRecieve

    End Function

#End Region

    Private Function PortConnect(ByRef objSocket As Socket, iPort As Integer) As cPortResult
        'Objective -Make TCP Connect
        Dim objReply As New cPortResult
        objReply.m_szError = String.Empty
        ' Closing first leaves the field Nothing, so cTCPConnect always builds a fresh socket
        ' rather than reusing one that was disconnected.
        ClosePortProc(objSocket)
        ' The connection is always to the loopback address, with a fixed 5 second connect limit.
        Dim objConnect As New cTCPConnect(objSocket, 5, "127.0.0.1", iPort)
        objConnect.Connect()
        ' The socket itself is checked instead of Connect's return value. A connect that finishes
        ' just after the 5 second wait still counts here.
        objReply.m_bOK = Connected(objSocket)
        If objReply.m_bOK = False Then
            objReply.m_szError = "Failed To Connect To Verifone"
            ClosePortProc(objSocket)
        End If
        cLog.Log(m_szAppPath, cLog.eLogType.eVerifoneMSR, "Out PortConnect OK: " & objReply.m_bOK & " Err: " & objReply.m_szError)
        Return objReply

    End Function

    Private Sub GetProgressData()
        'Objective - Get Progress Data
        cLog.Log(m_szAppPath, cLog.eLogType.eVerifoneMSR, "In GetProgressData Port: " & m_iProgressPort)
        Dim objPortRes As cPortResult = PortConnect(m_objProgressSocket, m_iProgressPort)
        Dim objProgressResponse As New cProgressResponse

        If objPortRes.m_bOK = True Then
            cLog.Log(m_szAppPath, cLog.eLogType.eVerifoneMSR, "GetProgressData Connected OK")
            'we need to have the timing as per original
            'it does two things: bytes successfully received
            'and bytes received from TCP
            'maybe there is a buffer on the port at OS level that we read from
            'and we have to do our own handling
            'eg the replys are accumulated in our bytearray/string - from there we look
            'at the contenuts to find what we need

            Dim iTimeOutInterval As Integer = 4
            Dim iSleepBeforeReply As Integer = 100
            Dim objRecieve As New cTCPReply
            Dim lExpectedBytes As Long = 0
            Dim bBuffer() As Byte = Nothing

            Try
                lExpectedBytes = m_objProgressSocket.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer)
            Catch ex As Exception
                lExpectedBytes = 0
            End Try

            If lExpectedBytes < 1 Then objRecieve.m_eStatus = cTCPReply.enumStatusTypes.DISCONNECTED

            ' A VB upper bound of lExpectedBytes makes the buffer lExpectedBytes + 1 bytes long.
            Dim bTempBuffer(lExpectedBytes) As Byte

            ' A new cTCPReply starts with m_eStatus = PACKETOK (0), so this loop runs only when
            ' the receive buffer size could be read and is positive.
            If objRecieve.m_eStatus = cTCPReply.enumStatusTypes.PACKETOK Then

                Do While m_bProgressRunning = True
                    'To Act On Socket Event
                    If m_objProgressSocket Is Nothing Then
                        objRecieve.m_eStatus = cTCPReply.enumStatusTypes.DISCONNECTED

                        Exit Do

                    ElseIf Not Connected(m_objProgressSocket) Then
                        objRecieve.m_eStatus = cTCPReply.enumStatusTypes.DISCONNECTED
                        Exit Do
                    End If

                    ' When this 4 second window ends the outer loop simply starts another one. The
                    ' thread polls until the flag is cleared or the socket drops.
                    Dim dtEndTime As Date = Date.Now.AddSeconds(iTimeOutInterval)

                    Do While Available(m_objProgressSocket) < 1
                        If TimerNowDue(dtEndTime, iTimeOutInterval) = True Then
                            'time is up so exit loop
                            Exit Do
                        Else
                            If Not Connected(m_objProgressSocket) Then
                                objRecieve.m_eStatus = cTCPReply.enumStatusTypes.DISCONNECTED
                                Exit Do
                            End If
                            If Available(m_objProgressSocket) < 1 Then
                                Thread.Sleep(iSleepBeforeReply)
                                If m_bProgressRunning = False Then
                                    Exit Do
                                Else

                                End If
                            Else
                                'there are available bytes to read so read them
                                Exit Do
                            End If
                        End If
                    Loop

                    If m_bProgressRunning = True Then

                        Dim lRead As Long = -1

                        ' With nothing available lRead stays -1, so the pass below is skipped.
                        If Available(m_objProgressSocket) >= 1 Then
                            bTempBuffer.Initialize()

                            Try
                                lRead = m_objProgressSocket.Receive(bTempBuffer, 0, bTempBuffer.Length, SocketFlags.None)
                            Catch ex As Exception
                                lRead = -1
                                objRecieve.m_eStatus = cTCPReply.enumStatusTypes.EXCEPTION
                                Exit Do
                            End Try

                        End If

                        If lRead <> -1 Then

                            objRecieve.m_lBytesRecieved += lRead

                            AddToArray(bTempBuffer, bBuffer, lRead)

                            objRecieve.ReplyString = System.Text.Encoding.Default.GetString(bBuffer, 0, bBuffer.Length)

                            ' Bytes are processed only when the socket has no more waiting. Until
                            ' then each read is appended to bBuffer across passes.
                            If Available(m_objProgressSocket) < 1 Then

                                cLog.Log(m_szAppPath, cLog.eLogType.eVerifoneMSR, "In GetProgressData Data: " & objRecieve.ReplyString)
                                objRecieve.m_eStatus = cTCPReply.enumStatusTypes.PACKETOK

                                ' A lone ACK is the acknowledgment of the listen command and
                                ' carries no message, so it is discarded.
                                If objRecieve.ReplyString = ChrW(6) Then
                                    'If Progress Data Is Reponse To Command Listen
                                    objRecieve.ReplyString = String.Empty
                                    objRecieve.m_lBytesRecieved = 0
                                    objRecieve.m_eStatus = cTCPReply.enumStatusTypes.PACKETOK
                                    bBuffer = Nothing
                                ElseIf objRecieve.ReplyString.EndsWith(vbLf) Then
                                    'Split on CRLF
                                    Dim pszLineBreak As String() = objRecieve.ReplyString.Split(vbLf)
                                    Dim iIndexer As Integer = 0
                                    For Each szReply As String In pszLineBreak
                                        If Not szReply Is Nothing AndAlso szReply.Length > 0 Then
                                            objProgressResponse.DecodeReply(szReply)
                                            'Only Fire On Change Of Messasge
                                            If Not m_szLastProgressMsg = objProgressResponse.Message Then
                                                ' Year 1 is the default Date, meaning ClosePort has
                                                ' not been called since OpenPort. Once ClosePort
                                                ' runs, no further events are raised until OpenPort
                                                ' is called again.
                                                If m_bClosePortActionTime.Year = 1 Then
                                                    'No Active Close, Therefore Ok To Fire
                                                    RaiseEvent OnProgressMessageRecieved(Me, New ProgressMessageEventArgs(objProgressResponse.Message))
                                                End If
                                                ' This is updated even when the event was suppressed
                                                ' by ClosePort.
                                                m_szLastProgressMsg = objProgressResponse.Message
                                            End If
                                            iIndexer += 1
                                        End If
                                    Next
                                    objRecieve.ReplyString = String.Empty
                                    objRecieve.m_lBytesRecieved = 0
                                    objRecieve.m_eStatus = cTCPReply.enumStatusTypes.PACKETOK
                                    bBuffer = Nothing
                                Else
                                    Thread.Sleep(0)
                                End If
                            End If
                        End If
                    End If

                Loop
            End If
        Else
        End If
        ' Clearing the field is the signal CloseThread waits on, and it also lets OpenPort start
        ' the thread again.
        m_objProgressThread = Nothing
    End Sub

    Private Sub GetResponseData()
        'When A Sale Operation Is Perfored In The Service By The Sale Event Fuction, The Service Will Write 
        'Progress Data When Performing The 
        'Sale Request. We Parse This Data And Pass It The App OnProgress Message Is Raised
        'The Response Is Passed This Event - Response Is Result Of The Sale Cancelled Or Timeout By Gaining A ResultCode < 0

        'The Read Only One Shot Event Isn't Raised If The Close Is Prompted By Someone Invoking Close On Port
        'Given The Way We Design Pure The Event Will Not Be Raised If The Form Is Being Closed

        cLog.Log(m_szAppPath, cLog.eLogType.eVerifoneMSR, "In GetResponseData Port: " & m_iTransactionPort)
        Dim objPortRes As cPortResult = PortConnect(m_objTransactionSocket, m_iTransactionPort)
        Dim eEventType As eRaiseEventType = eRaiseEventType.eNone
        Dim objSaleResponse As New cCardWaitResponse

        If objPortRes.m_bOK = True Then
            cLog.Log(m_szAppPath, cLog.eLogType.eVerifoneMSR, "GetResponseData Connected OK")
            'Objective - Get Readable Data From The Sale Socket
            'Called By New Thread, So Acts In Background
            'Call Sale Data Listen & Wait For Result.
            'We Send A Command Byte Stream To Verifone TCP/IP Port
            'Allow The Sale Message To Go To Window And Wait For Response Which Will Be The Card Swipe Card No Or Timeout/Cancel

            'Following Will Wait For Card Swipe Or Until The PED Cancel Button Is Pressed On The Device, Then Return Reply

            Dim szCommandListen As String = "GDET,0,0,0" & vbCrLf

            'While The Device Is Listening, Verifone Server Is Connected To Us, And We Await The Response
            If SendTCPData(szCommandListen, m_objTransactionSocket) = True Then
                ' Exactly one byte is read, with a 4 second limit. Anything other than a single
                ' ACK (ChrW(6)) ends the thread with no event raised.
                Dim szAck As String = GetReply(m_objTransactionSocket, 1, String.Empty, 4).ReplyString
                If szAck = ChrW(6) Then
                    'We Got The Listen Echo

                    'Each Command Is Immediately Acknowledge By The Device And We Get The Echo .....Carriage Loop
                    'Once The Echo Is Given, We Can Proceed To Wait For The Response

                    m_bGotAck = True

                    Dim iTimeOutInterval As Integer = 4
                    ' The marker is empty, so the marker branch below never runs. Replies are
                    ' handled only once the socket is drained and the text ends in LF.
                    Dim szEndMarker As String = String.Empty
                    Dim iSleepBeforeReply As Integer = 100

                    Dim objRecieve As New cTCPReply
                    Dim lExpectedBytes As Long = 0
                    Dim bBuffer() As Byte = Nothing

                    Try
                        lExpectedBytes = m_objTransactionSocket.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer)
                    Catch ex As Exception
                        lExpectedBytes = 0
                    End Try

                    If lExpectedBytes < 1 Then objRecieve.m_eStatus = cTCPReply.enumStatusTypes.DISCONNECTED

                    Dim bTempBuffer(lExpectedBytes) As Byte

                    ' As with the progress loop, the default PACKETOK status is what lets this
                    ' loop start. DISCONNECTED from a zero buffer size skips it entirely.
                    If objRecieve.m_eStatus = cTCPReply.enumStatusTypes.PACKETOK Then

                        Do While m_bReadRunning = True
                            'Do Do While True, as Sale Is Required.

                            'no socket then exit
                            If m_objTransactionSocket Is Nothing Then
                                objRecieve.m_eStatus = cTCPReply.enumStatusTypes.DISCONNECTED
                                Exit Do
                            End If

                            If Not Connected(m_objTransactionSocket) Then
                                objRecieve.m_eStatus = cTCPReply.enumStatusTypes.DISCONNECTED
                                Exit Do
                            End If

                            Dim dtEndTime As Date = Date.Now.AddSeconds(iTimeOutInterval)

                            Do While Available(m_objTransactionSocket) < 1
                                If TimerNowDue(dtEndTime, iTimeOutInterval) = True Then
                                    Exit Do
                                End If
                                If m_bReadRunning = False Then
                                    Exit Do
                                End If
                                If Not Connected(m_objTransactionSocket) Then
                                    objRecieve.m_eStatus = cTCPReply.enumStatusTypes.DISCONNECTED
                                    Exit Do
                                End If
                                If Available(m_objTransactionSocket) >= 1 Then
                                    Exit Do
                                Else
                                    Thread.Sleep(iSleepBeforeReply)
                                    If m_bReadRunning = False Then
                                        Exit Do
                                    End If
                                End If
                            Loop
                            Dim lRead As Long = -1

                            If Available(m_objTransactionSocket) >= 1 Then

                                bTempBuffer.Initialize()

                                Try
                                    lRead = m_objTransactionSocket.Receive(bTempBuffer, 0, bTempBuffer.Length, SocketFlags.None)
                                Catch ex As Exception
                                    lRead = -1
                                    objRecieve.m_eStatus = cTCPReply.enumStatusTypes.EXCEPTION
                                    Exit Do
                                End Try
                            End If

                            If lRead <> -1 Then      'nothing read

                                objRecieve.m_lBytesRecieved += lRead

                                AddToArray(bTempBuffer, bBuffer, lRead)

                                objRecieve.ReplyString = System.Text.Encoding.Default.GetString(bBuffer, 0, bBuffer.Length)

                                If szEndMarker.Length > 0 Then
                                    'Caller Is Expecting An End Marker
                                    Dim cEndMarker As Char() = szEndMarker.ToCharArray()

                                    Dim bEqual As Boolean = False
                                    Dim lStartSearchPosn As Integer = objRecieve.ReplyString.Length - szEndMarker.Length
                                    Dim cBody As Char() = objRecieve.ReplyString.ToCharArray()

                                    If lStartSearchPosn < 0 Then
                                        Continue Do
                                    End If

                                    For i As Integer = 0 To cEndMarker.Length - 1
                                        If Asc(cEndMarker(i)) <> Asc(cBody(lStartSearchPosn)) Then bEqual = True
                                        lStartSearchPosn += 1
                                    Next
                                    If bEqual = False Then
                                        'We Have The End Marker
                                        objRecieve.m_eStatus = cTCPReply.enumStatusTypes.PACKETOK
                                        Exit Do
                                    Else
                                        'We Didn't Get It - So Carry On
                                    End If
                                Else
                                    'Caller Is Not Looking For An End Marker Or Number Of Characers
                                    If Available(m_objTransactionSocket) < 1 Then
                                        'No More Data To Read, So We Process What We Have
                                        cLog.Log(m_szAppPath, cLog.eLogType.eVerifoneMSR, "In GetResponseData Data Bytes: " & objRecieve.m_lBytesRecieved)

                                        objRecieve.m_eStatus = cTCPReply.enumStatusTypes.PACKETOK

                                        If objRecieve.ReplyString.EndsWith(vbLf) Then
                                            'Split on CRLF
                                            m_bGotAck = False

                                            Dim pszLineBreak As String() = objRecieve.ReplyString.Split(vbLf)
                                            Dim iIndexer As Integer = 0

                                            For Each szReply As String In pszLineBreak
                                                If Not szReply Is Nothing AndAlso szReply.Length > 0 Then
                                                    objSaleResponse.DecodeReply(szReply)
                                                    objRecieve.ReplyString = String.Empty
                                                    objRecieve.m_lBytesRecieved = 0
                                                    objRecieve.m_eStatus = cTCPReply.enumStatusTypes.PACKETOK
                                                    bBuffer = Nothing

                                                    'Set Event Flag For When We Exit The Active Do While True 
                                                    Select Case objSaleResponse.ResultCode
                                                        Case -135
                                                            'Transaction Cancelled
                                                            eEventType = eRaiseEventType.eOnPedTimeout
                                                        Case -99
                                                            'Pin-Pad Key Cancel Pressed
                                                            eEventType = eRaiseEventType.eOnPedCancelPressed
                                                        Case -90, -85, -70, -30, -12, -5, -4
                                                            'No Event To Raise
                                                        Case 0
                                                            'Card Swiped ok
                                                            eEventType = eRaiseEventType.eOnCardDataRecieved
                                                        Case Else
                                                            'Error
                                                    End Select
                                                    'as we should only rec one line after ack - when card swiped, we can bail out of loop regardless
                                                    iIndexer += 1
                                                End If
                                            Next

                                            ' Both branches leave the loop. The thread ends after
                                            ' the first LF-terminated reply, however many lines it
                                            ' held.
                                            If iIndexer > 1 Then
                                                Exit Do
                                            Else
                                                'its not in the form end
                                            End If

                                            Exit Do
                                        Else
                                            Thread.Sleep(0)
                                        End If
                                    End If
                                End If
                            Else

                                'this happens after the cancel button is pressed on the pinpad and menu is still displaying

                                If m_bReadRunning = False Then
                                    'Programe Has Been Shutdown
                                    Exit Do
                                Else
                                    Continue Do
                                End If
                            End If
                        Loop
                    End If
                Else
                End If
            Else
            End If
        Else
        End If
        ' The field is cleared before any event is raised. ClosePort's wait can therefore end, and
        ' a handler that calls OpenPort can start a new read thread.
        m_objReadThread = Nothing
        ' After ClosePort sets m_bReadRunning False, the thread ends here without raising
        ' anything.
        If m_bReadRunning = True Then
            'This Ensures That The Event Is Only Raised If The Read Is Active
            If m_bClosePortActionTime.Year = 1 Then
                'No Close Port Process Has Been Activated
                cLog.Log(m_szAppPath, cLog.eLogType.eVerifoneMSR, "GetResponseData EnentRaise: " & eEventType & " CardNo Length: " & objSaleResponse.CardNo.Length)
                Select Case eEventType
                    Case eRaiseEventType.eNone
                    Case eRaiseEventType.eOnPedCancelPressed
                        ' Both sockets are closed before the event is raised, so a handler sees
                        ' the ports already shut. The progress thread then sees the disconnect and
                        ' exits.
                        ClosePortProc(m_objTransactionSocket)
                        ClosePortProc(m_objProgressSocket)
                        ' Events are raised on this worker thread, not the UI thread, so form
                        ' handlers must marshal with Invoke before touching controls.
                        RaiseEvent OnPedCancelPressed(Me, New EventArgs)
                    Case eRaiseEventType.eOnCardDataRecieved
                        ClosePortProc(m_objTransactionSocket)
                        ClosePortProc(m_objProgressSocket)
                        RaiseEvent OnCardDataRecieved(Me, New MagSwipeEventArgs(objSaleResponse.CardNo))
                    Case eRaiseEventType.eOnPedTimeout
                        ClosePortProc(m_objTransactionSocket)
                        ClosePortProc(m_objProgressSocket)
                        RaiseEvent OnPedTimeout(Me, New EventArgs)
                End Select

            End If
        End If

    End Sub

    ''' <summary>
    ''' dtNextTime is ByRef but is never changed here.
    ''' </summary>
    Private Function TimerNowDue(ByRef dtNextTime As Date, dTimeoutSeconds As Double) As Boolean
        'Objective - If Time Has Expired Returns True
        Dim dtNow As Date = Date.Now
        Dim dtSpan As TimeSpan = dtNextTime - dtNow
        If dtNow >= dtNextTime Then
            'Normal Process - Timer Has Elapsed
            Return True
        End If
        If dtSpan.TotalSeconds < 0 Then
            'Time Lapse
            Return True
        End If
        ' A deadline more than timeout + 1 seconds away means the clock moved back. Example:
        ' timeout 4 with the clock set back 10 s leaves about 14 s to go, which is more than 5, so
        ' the wait ends.
        If dtSpan.TotalSeconds > dTimeoutSeconds + 1 Then
            'If Clock Is Changed On PC, Then We Need This Block And To Return True
            'PC Cannot Have Been Ask'd To Wait For Longer For Time Of Timeout
            Return True
        End If
        Return False
    End Function

    Private Sub AddToArray(arrToAdd() As Byte, ByRef arrMain() As Byte, lBytesToAdd As Long)
        'Objective -Used By Receive Function, Concats arrToAdd To The End Of arrMain
        'This Receive Is Used To Read From The Port's Buffer - Which Could Have More Than One Line (Progress Light Messages -GDET,A,1,GETTING CARD READ|GET,GDET,0,0,,)
        'Over The Reading Period

        'Start New Buffer If Required
        Dim lStartOffset As Long
        If Not arrMain Is Nothing Then
            lStartOffset = arrMain.Length
            ' Example: a 10 byte arrMain plus 5 new bytes is resized to upper bound 14, and the
            ' copy starts at offset 10.
            ReDim Preserve arrMain(lStartOffset + lBytesToAdd - 1)
        Else
            ' A zero-byte read on an empty buffer gives an empty array, not Nothing, so the
            ' GetString calls that follow still get an array.
            ReDim arrMain(lBytesToAdd - 1)
        End If

        'arrMain Now Has A Length, Add To This
        Array.Copy(arrToAdd, 0, arrMain, lStartOffset, lBytesToAdd)

    End Sub

    Private Function ConvertStringToByteArray(stringToConvert As String) As Byte()
        Dim iIndex As Long = 0
        ' Each character maps to one byte through Asc. The commands sent here are all ASCII text.
        Dim bArray(stringToConvert.Length - 1) As Byte
        For Each fChr As Char In stringToConvert
            bArray(iIndex) = Asc(fChr)
            iIndex += 1
        Next
        Return bArray
    End Function


    Private Function SendTCPData(szData As String, objSocket As Socket) As Boolean
        'Objective - For The Passed Socket, Send The Data To The Port

        Dim bRetVal As Boolean = False

        If Not objSocket Is Nothing Then
            Dim bTxData() As Byte = ConvertStringToByteArray(szData)
            cLog.Log(m_szAppPath, cLog.eLogType.eVerifoneMSR, "SendTCPData TCP: " & bTxData.Length & " Bytes Data = " & szData)
            Dim iBytesSent As Integer = 0

            If Not bTxData Is Nothing AndAlso bTxData.Length > 0 Then
                Try
                    iBytesSent = objSocket.Send(bTxData, 0, bTxData.Length, SocketFlags.None)
                Catch ex As Exception
                    iBytesSent = -1
                End Try

                ' Success requires the whole buffer to go out in a single Send call.
                If iBytesSent = bTxData.Length Then
                    bRetVal = True
                Else
                End If
            End If
        Else
        End If

        Return bRetVal

    End Function

    ''' <summary>
    ''' Returns -1 for Nothing or a socket that throws. Callers test "&lt; 1", so -1 counts as no
    ''' data.
    ''' </summary>
    Default Public ReadOnly Property Available(objSocket As Socket) As Integer
        Get
            Dim iAvailable As Integer = -1
            If Not objSocket Is Nothing Then
                Try
                    iAvailable = objSocket.Available
                Catch ex As Exception
                    iAvailable = -1
                End Try
            End If
            Return iAvailable
        End Get
    End Property

    Public Function Read(ByRef objSocket As Socket, buffer As Byte(), Offset As Integer, Size As Integer) As Integer
        Dim iRead As Integer = -1
        Try
            iRead = objSocket.Receive(buffer, Offset, Size, SocketFlags.None)
        Catch ex As Exception
            iRead = -1
        End Try
        Return iRead
    End Function

    ''' <summary>
    ''' Socket.Connected reflects the state at the last operation, so a peer close may show only
    ''' after a Receive.
    ''' </summary>
    Public ReadOnly Property Connected(objSocket As Socket) As Boolean
        Get
            Dim bConnected As Boolean = False
            If Not objSocket Is Nothing Then
                Try
                    bConnected = objSocket.Connected
                Catch ex As Exception
                    bConnected = False
                End Try
            Else
            End If
            Return bConnected
        End Get
    End Property

#Region "Close Down"

    Private Sub CloseThread()
        'See Close Port
        'Created This To Make Sure That We Close On Disconnect i.e CaseSee
        Dim bBytesWritten As Boolean = False
        ' m_bGotAck is True only while a listen has been acknowledged and no reply has been
        ' processed. Only then is there a pending wait on the terminal to cancel.
        If m_bGotAck = True Then
            m_bGotAck = False
            cLog.Log(m_szAppPath, cLog.eLogType.eVerifoneMSR, "In CloseThread")
            bBytesWritten = SendTCPData("CONTTXN,54,," & vbCrLf, m_objTransactionSocket)
            If Not bBytesWritten = True Then
            Else
                Dim szAck As String = GetReply(m_objTransactionSocket, 1, String.Empty, 2).ReplyString
                If Not szAck = ChrW(6) Then
                    'We Cannot Stop The Transaction, So Can't Do Anything But Kill The Socket
                Else
                    'If You Try To Close Where A Sale Has Just Been Made, Then The CONTTXN Is Echo'ed 
                    'by the ACK and unhandled in GetReply
                    Dim objMagReply As cTCPReply = GetReply(m_objTransactionSocket, 0, String.Empty, 2)
                    'This Will Drop Through After The Timeout
                    Select Case objMagReply.m_eStatus
                        Case cTCPReply.enumStatusTypes.PACKETOK
                            'Should Not Get Here As We Have Just Pulled CancelOK
                        Case cTCPReply.enumStatusTypes.TIMEOUT
                            'We Will Wait For The Threads To Unwind
                        Case cTCPReply.enumStatusTypes.EXCEPTION
                        Case cTCPReply.enumStatusTypes.NOTCONNECTED
                    End Select
                End If
            End If
        End If
        ' The progress loop checks this flag after each 100 ms sleep. The sockets are closed only
        ' once that thread has cleared m_objProgressThread.
        m_bProgressRunning = False                'This Terminates The Progress Thread On Next ControlBall
        Do While Not m_objProgressThread Is Nothing
            Thread.Sleep(10)
        Loop
        ClosePortProc(m_objProgressSocket)
        ClosePortProc(m_objTransactionSocket)
    End Sub

    Public Sub ClosePort()
        'User Closes PortUtil Class
        'Caller Will Get No Event, As The Event Is Ignored, As Set By Close Activity

        m_bClosePortActionTime = Date.Now
        m_bReadRunning = False                     'This Terminates The Reader Thread In Next Control Ball
        ' This blocks the caller until the read thread finishes. That can take up to the 5 second
        ' connect or the 4 second ACK wait. Called from inside one of this class's event handlers
        ' it returns at once, because the field is already Nothing by then.
        Do While Not m_objReadThread Is Nothing
            Thread.Sleep(10)
        Loop
        ' The cancel exchange and the socket teardown run on their own thread, so ClosePort
        ' returns without waiting for them.
        Dim objThread As New Thread(AddressOf CloseThread)
        objThread.Start()
    End Sub

    ''' <summary>
    ''' objSocket is ByRef, so the caller's field is set to Nothing after the close. The lock is
    ''' Shared, which serialises closes across all instances.
    ''' </summary>
    Private Sub ClosePortProc(ByRef objSocket As Socket)
        SyncLock m_objPortLock
            Try
                'When Calling This Function, We Must Already Be The Port Owner
                If Not objSocket Is Nothing Then
                    If Connected(objSocket) = True Then
                        cLog.Log(m_szAppPath, cLog.eLogType.eVerifoneMSR, "In ClosePortProc")
                        Try
                            objSocket.Disconnect(False)
                        Catch ex As Exception
                        End Try
                    End If
                    Try
                        objSocket.Close()
                    Catch ex As Exception
                    End Try
                    objSocket = Nothing
                End If
                ' Exit Sub inside SyncLock still releases the lock.
                Exit Sub
            Catch ex As Exception
            End Try
        End SyncLock

    End Sub

#End Region

#Region "Objects And enums"
    Public Class cMSRResult
        Public m_bOK As Boolean = False
        Public m_szError As String = String.Empty
        Public m_szTrack1 As String = String.Empty
        Public m_szTrack2 As String = String.Empty
        Public m_szTrack3 As String = String.Empty

        Public ReadOnly Property AnyData() As Boolean
            Get
                If Not m_szTrack1 Is Nothing AndAlso m_szTrack1.Length > 0 Then
                    Return True
                End If
                If Not m_szTrack2 Is Nothing AndAlso m_szTrack2.Length > 0 Then
                    Return True
                End If
                If Not m_szTrack3 Is Nothing AndAlso m_szTrack3.Length > 0 Then
                    Return True
                End If
                Return False
            End Get
        End Property
    End Class
    Private Enum eRaiseEventType
        eNone
        eOnCardDataRecieved
        eOnPedCancelPressed
        eOnPedTimeout
    End Enum

    Private Class cProgressResponse
        'Returns Result From Progress Data
        Private m_szMessage As String
        Private m_iResultCode As Integer
        Public ReadOnly Property ResultCode() As Integer
            Get
                Return m_iResultCode
            End Get
        End Property
        Public ReadOnly Property Message() As String
            Get
                If m_szMessage Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szMessage
                End If
            End Get
        End Property

        ''' <summary>
        ''' Field 0 is the result code and field 3 is the message. Example: "GDET,A,1,GETTING CARD
        ''' READ" gives code -1, because CInt fails on "GDET", and message "GETTING CARD READ". A
        ''' trailing CR stays on the last field.
        ''' </summary>
        Public Sub DecodeReply(szReply As String)
            m_szMessage = String.Empty
            m_iResultCode = -1
            If Not szReply Is Nothing AndAlso szReply.Length > 0 Then
                szReply = szReply.Replace(ChrW(6), "")
                If szReply.ToCharArray().Length >= 2 Then
                    Dim pszGDet As String() = szReply.Split(",")
                    For i As Integer = 0 To pszGDet.Length - 1
                        Try

                            Select Case i
                                Case 0
                                    ' A non-numeric field is caught and leaves the result code at
                                    ' -1.
                                    m_iResultCode = CInt(pszGDet(i))
                                Case 3
                                    m_szMessage = pszGDet(i)
                                Case 4
                                    '*' Still Unknown At The Moment
                            End Select
                        Catch ex As Exception
                        End Try
                    Next
                Else
                End If
            Else
            End If
        End Sub
    End Class

    Private Class cCardWaitResponse
        Private m_szCardNo As String
        Private m_iResultCode As Integer
        Public ReadOnly Property ResultCode() As Integer
            Get
                Return m_iResultCode
            End Get
        End Property
        Public ReadOnly Property CardNo() As String
            Get
                If m_szCardNo Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szCardNo
                End If
            End Get
        End Property

        ''' <summary>
        ''' Field 0 is the result code and field 1 the card number. A reply under 2 characters, or
        ''' with no field 1, leaves code -1 and an empty card number.
        ''' </summary>
        Public Sub DecodeReply(szReply As String)
            m_szCardNo = String.Empty
            m_iResultCode = -1
            If Not szReply Is Nothing AndAlso szReply.Length > 0 Then
                szReply = szReply.Replace(ChrW(6), "")
                If szReply.ToCharArray().Length >= 2 Then
                    Dim pszGEDT As String() = szReply.Split(",")
                    For i As Integer = 0 To pszGEDT.Length - 1
                        Try
                            Select Case i
                                Case 0
                                    m_iResultCode = CInt(pszGEDT(i))
                                Case 1
                                    m_szCardNo = pszGEDT(i)
                                Case 2
                                    '*'Not Interested
                                Case 3
                                    '*'Card Type ChipAndPin
                            End Select
                        Catch ex As Exception
                        End Try
                    Next
                Else
                End If

            Else

            End If
        End Sub
    End Class

#End Region

End Class
