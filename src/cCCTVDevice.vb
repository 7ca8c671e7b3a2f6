''' <summary>
''' Sends the journal lines of transaction items to one external device over a serial port, a TCP
''' socket or a daily text file, chosen by the device record's comms mode. Init stores the record,
''' closes any open channel and opens the one for that mode; Process then hands each item to a
''' private output object that builds the lines and writes them on its own thread. When Process
''' finds the socket missing or disconnected, it starts a background reconnect instead of sending.
''' Output from all instances shares one lock and reconnects share another.
''' </summary>
Public Class cCCTVDevice
    Implements IDisposable

    ''' <summary>
    ''' Shared by every instance, so output to all devices, whatever the channel, runs one item at a
    ''' time, and the lines of one item are never interleaved with another's.
    ''' </summary>
    Private Shared m_OutPutLock As New Object
    ''' <summary>
    ''' Shared by every instance, so reconnect attempts for different devices run one after another
    ''' rather than side by side.
    ''' </summary>
    Private Shared m_objConnectLock As New Object
    Private m_objSerialPort As cSerialPortEx = Nothing
    ''' <summary>
    ''' Replaced by OpenSocket and by background reconnects; each output object keeps the reference
    ''' that was current when it was created.
    ''' </summary>
    Private m_objSocket As System.Net.Sockets.Socket = Nothing
    Private m_objThisDeviceRec As cExternalDevicesRec = Nothing
    Private m_szLocationCode As String = String.Empty
    Private m_iWidth As Integer
    Private m_szAppPath As String = String.Empty
    Private m_objBaseForm As Windows.Forms.Form
    Private m_szIP As String = String.Empty
    Private m_iPort As Integer = 0
    ''' <summary>
    ''' Set while a reconnect runs so that further requests from Process return at once instead of
    ''' queuing behind the connect lock.
    ''' </summary>
    Private m_bReconnecting As Boolean
    ''' <summary>
    ''' Cleared by ClosePort and set again when this device opens; each queued item takes a copy.
    ''' </summary>
    Private m_bRunning As Boolean = True
    ''' <summary>
    ''' Returns False for Nothing or when reading Connected throws, as on a disposed socket;
    ''' Connected reports the state as of the socket's last operation, so a dropped peer may only
    ''' show after a send fails.
    ''' </summary>
    Private Function SocketConnected(ByRef objSocket As System.Net.Sockets.Socket) As Boolean
        Dim bResult As Boolean = False

        If objSocket Is Nothing = False Then
            ' Get the state of the TCP/IP connection.
            Try
                bResult = objSocket.Connected
            Catch ex As Exception
                bResult = False
            End Try
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Shuts down both directions only while still connected, then always closes, ignoring errors
    ''' from either step. Because the parameter is ByRef, the caller's field becomes Nothing, which
    ''' Process reads as a need to reconnect.
    ''' </summary>
    Private Sub CloseSocket(ByRef objSocket As System.Net.Sockets.Socket)
        If objSocket Is Nothing = False Then
            If SocketConnected(objSocket) Then
                Try
                    objSocket.Shutdown(Net.Sockets.SocketShutdown.Both)
                Catch ex As Exception

                End Try
            End If

            Try
                objSocket.Close()
            Catch ex As Exception

            End Try
            objSocket = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Always discards the old socket and builds a fresh one with 2 second send and receive
    ''' timeouts, then connects with a 5 second limit. Returns True only when connected; on failure
    ''' the socket is closed and the caller's variable left Nothing, so the next Process call
    ''' schedules another attempt.
    ''' </summary>
    Private Function ReconnectSocket(ByRef objSocket As System.Net.Sockets.Socket, ByVal szIP As String, ByVal iPort As Integer) As Boolean
        Dim bResult As Boolean = False

        CloseSocket(objSocket)
        If objSocket Is Nothing Then
            Try
                objSocket = New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
                objSocket.SendTimeout = 2000
                objSocket.ReceiveTimeout = 2000
            Catch ex As Exception
                objSocket = Nothing
            End Try
        End If

        If szIP.Length > 0 Then
            Dim objConnect As cTCPConnect = Nothing
            ' cTCPConnect creates the socket itself through its ByRef parameter when creation
            ' above failed; its return value is not used, and the state is read again from the
            ' socket below.
            objConnect = New cTCPConnect(objSocket, 5, szIP, iPort)
            objConnect.Connect()

            bResult = SocketConnected(objSocket)
            If bResult = False Then
                CloseSocket(objSocket)
            End If
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Runs on its own thread started by Process, so the caller never waits out the connect
    ''' timeout. The result is not checked here; success shows up as a connected m_objSocket on the
    ''' next Process call.
    ''' </summary>
    Private Sub DoReconnectSocket()
        If m_bReconnecting = True Then Exit Sub
        SyncLock m_objConnectLock
            Try
                m_bReconnecting = True
                ReconnectSocket(m_objSocket, m_szIP, m_iPort)
                m_bReconnecting = False
            Catch ex As Exception

            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' On failure the caller's socket is always closed and set to Nothing, with the reason in
    ''' m_szError. On success the device's running flag is switched back on.
    ''' </summary>
    Private Function OpenSocket(ByRef objSocket As System.Net.Sockets.Socket, ByVal szIP As String, ByVal iPort As Integer) As cOpenSocketResult
        Dim objResult As New cOpenSocketResult

        objResult.m_szError = String.Empty
        If szIP.Length > 0 Then
            ' Runs exactly once; a connected socket leaves early, otherwise the socket is closed
            ' before the loop ends.
            For iAttempt As Integer = 1 To 1
                'the idea of this was that the first failure should make a reconnect happen for the next time,
                'possibly causing the second attempt to work
                objResult.m_szError = String.Empty
                objResult.m_bConnected = False
                CloseSocket(objSocket)
                Try
                    objSocket = New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
                Catch ex As Exception
                    objSocket = Nothing
                End Try

                If objSocket Is Nothing = False Then

                    Try
                        objSocket.SendTimeout = 2000
                    Catch ex As Exception
                        objResult.m_szError = ex.Message
                    End Try

                    Try
                        objSocket.ReceiveTimeout = 2000
                    Catch ex As Exception
                        objResult.m_szError = ex.Message
                    End Try

                    ' A failure setting either timeout leaves its message in m_szError and skips
                    ' the connect attempt entirely.
                    If objResult.m_szError.Length > 0 Then
                        'can't really continue here
                        objResult.m_bConnected = False
                    Else
                        Dim objConnect As cTCPConnect = Nothing
                        ' Waits at most 5 seconds for the connect; the outcome is taken from the
                        ' socket's own state rather than from Connect's return.
                        objConnect = New cTCPConnect(objSocket, 5, szIP, iPort)
                        objConnect.Connect()
                        objResult.m_bConnected = SocketConnected(objSocket)
                    End If

                End If

                If objResult.m_bConnected Then
                    Exit For
                Else
                    CloseSocket(objSocket)
                End If
            Next
        Else
            ' An empty IP fails without creating a socket.
            objResult.m_szError = "No IP Address"
            objResult.m_bConnected = False
        End If

        If objResult.m_bConnected = False Then
            CloseSocket(objSocket)
        Else
            m_bRunning = True
        End If

        Return objResult
    End Function

    ''' <summary>
    ''' In TCP mode a socket that is Nothing does not send but triggers a reconnect. In serial mode
    ''' only the port object's existence is checked, and text file mode always counts as connected.
    ''' </summary>
    Public Sub Process(ByVal objItem As cTransItem, ByVal objTrans As cTransaction)
        Dim bConnected As Boolean = False
        Dim bNeedsReConnect As Boolean = False


        ' With no device record neither flag gets set, so Process does nothing until Init has
        ' stored one.
        If Me.m_objThisDeviceRec Is Nothing = False Then
            Select Case Me.m_objThisDeviceRec.m_eCommsMode
                Case cExternalDevicesRec.eCommsMode.eSerial
                    If Me.m_objSerialPort Is Nothing = False Then bConnected = True
                Case cExternalDevicesRec.eCommsMode.eTCPIP
                    If Me.m_objSocket Is Nothing = False Then
                        bConnected = SocketConnected(m_objSocket)
                        If bConnected = False Then
                            ' A socket that exists but is disconnected is not closed here;
                            ' ReconnectSocket closes it on the background thread.
                            bNeedsReConnect = True
                        End If
                    Else
                        bNeedsReConnect = True
                    End If
                Case cExternalDevicesRec.eCommsMode.eTextFile
                    bConnected = True
            End Select


        End If

        If bConnected = True Then
            If objItem Is Nothing = False Then
                ' The output object copies the current port and socket references and builds its
                ' lines here in the calling thread. m_objThisDeviceRec is known to be non-null at
                ' this point because bConnected is only set inside that check.
                Dim objThread As New cOutputThread(m_objSerialPort, m_objSocket, objItem, m_szLocationCode, objTrans, m_iWidth, Me.m_objThisDeviceRec.m_eCommsMode, m_szAppPath, m_szIP, m_iPort)
                objThread.Running = m_bRunning
                objThread.Start()
            End If
        End If

        ' When a reconnect is needed this item is not sent; only items processed after the
        ' reconnect succeeds reach the device.
        If bNeedsReConnect = True Then
            Dim objThreadReconnect As New Threading.Thread(AddressOf Me.DoReconnectSocket)
            objThreadReconnect.Name = "CCTV DoReconnectSocket"
            objThreadReconnect.Start()
        End If

    End Sub

    ''' <summary>
    ''' Returns True only when the channel for the record's mode opened; a Nothing record or a mode
    ''' not listed below returns False with everything closed.
    ''' </summary>
    Public Function Init(ByVal objDeviceRec As cExternalDevicesRec, ByVal szAppPath As String, ByVal objBaseForm As Windows.Forms.Form) As Boolean
        Dim bResult As Boolean = False
        m_objThisDeviceRec = objDeviceRec
        ' The location code is read once here and passed into every item's journal.
        m_szLocationCode = cGlobalOptions.GetOption.LocationCode
        m_szAppPath = szAppPath
        m_objBaseForm = objBaseForm
        ' Sets this device's running flag to False; each successful branch below sets it back to
        ' True.
        ClosePort()

        If Me.m_objThisDeviceRec Is Nothing = False Then

            m_iPort = Me.m_objThisDeviceRec.m_iIPPort
            m_szIP = Me.m_objThisDeviceRec.IPAddress
            ' m_lLongData1 of the record supplies the line width handed to each item's Journal.
            m_iWidth = Me.m_objThisDeviceRec.m_lLongData1

            Select Case Me.m_objThisDeviceRec.m_eCommsMode
                Case cExternalDevicesRec.eCommsMode.eSerial
                    bResult = OpenPort(Me.m_objThisDeviceRec.m_iComPort, Me.m_objThisDeviceRec.m_iBaudRate)
                Case cExternalDevicesRec.eCommsMode.eTCPIP
                    Dim objResult As cOpenSocketResult = OpenSocket(m_objSocket, Me.m_objThisDeviceRec.IPAddress, Me.m_objThisDeviceRec.m_iIPPort)
                    bResult = objResult.m_bConnected
                Case cExternalDevicesRec.eCommsMode.eTextFile
                    ' Calls cUtilities.DeleteFilesFromFolder on the app folder with the same
                    ' *_CCTV.txt pattern that OutPutDisplay writes to.
                    cUtilities.DeleteFilesFromFolder(Me.m_szAppPath, "*_CCTV.txt", 7)
                    m_bRunning = True
                    bResult = True
            End Select


        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Clearing the running flag stops output for this device only.
    ''' </summary>
    Public Sub ClosePort()
        m_bRunning = False

        ' Close and Dispose each swallow their own errors and the field is always cleared, so
        ' ClosePort can be called repeatedly, as Init, OpenPort and Dispose do.
        If Me.m_objSerialPort Is Nothing = False Then
            Try
                If Me.m_objSerialPort.IsOpen Then
                    Me.m_objSerialPort.Close()
                End If
            Catch ex As Exception

            End Try

            Try
                Me.m_objSerialPort.Dispose()
            Catch ex As Exception

            End Try

            Me.m_objSerialPort = Nothing
        End If

        CloseSocket(m_objSocket)

    End Sub

    ''' <summary>
    ''' Opens the port as COM followed by the number, so port 3 at 9600 baud gives COM3 at 9600.
    ''' Both values must be above zero; otherwise no port object is created and False is returned.
    ''' </summary>
    Private Function OpenPort(ByVal iPort As Integer, ByVal iBaud As Integer) As Boolean
        Dim bResult As Boolean = False

        ' ClosePort always leaves m_objSerialPort Nothing, so a new port object is created on
        ' every call.
        ClosePort()

        If iPort > 0 And iBaud > 0 Then

            If Me.m_objSerialPort Is Nothing Then
                Me.m_objSerialPort = New cSerialPortEx("cCCTVDevice.OpenPort", m_szAppPath)
            End If

            If Me.m_objSerialPort Is Nothing = False Then
                Try
                    ' Each setting sits in its own Try so that a rejected value does not stop the
                    ' rest; success is judged only by IsOpen after Open.
                    Me.m_objSerialPort.BaudRate = iBaud
                Catch ex As Exception

                End Try

                Try
                    Me.m_objSerialPort.PortName = "COM" & iPort
                Catch ex As Exception

                End Try
                'the idea of this was to try not to hang the read process if no data, but it is not well supported in .net
                Try
                    Me.m_objSerialPort.WriteTimeout = 2000
                Catch ex As Exception

                End Try

                Try
                    Me.m_objSerialPort.WriteBufferSize = 100
                Catch ex As Exception

                End Try

                Try
                    Me.m_objSerialPort.Open()
                Catch ex As Exception

                End Try

                bResult = Me.m_objSerialPort.IsOpen

            End If
        End If

        ' On failure the port is released and the running flag stays False, so Process treats the
        ' device as not connected.
        If bResult = False Then
            ClosePort()
        Else
            m_bRunning = True
        End If

        Return bResult
    End Function

    Public Sub New()

    End Sub

    Private disposedValue As Boolean        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The flag is set after the first call, so later Dispose calls skip ClosePort.
        If Not Me.disposedValue Then
            If disposing Then
                Me.ClosePort()
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Holds everything needed to write one item's lines and writes them on a new thread, so
    ''' Process returns without waiting on the device.
    ''' </summary>
    Private Class cOutputThread
        ''' <summary>
        ''' Taken from the device when the item is queued, so closing one device does not silence
        ''' another.
        ''' </summary>
        Private m_bRunning As Boolean = True
        Public Property Running() As Boolean
            Get
                Return m_bRunning
            End Get
            Set(ByVal value As Boolean)
                m_bRunning = value
            End Set
        End Property

        ''' <summary>
        ''' Holds the shared output lock for the whole item, so a slow device delays output queued
        ''' for every other device. Each failed write is swallowed and the remaining lines are still
        ''' tried; with the running flag False nothing is written.
        ''' </summary>
        Private Sub OutPutDisplay()
            'this is done in a thread and a lock so that multiple output to printer doesn't have to wait for output to the screen

            SyncLock m_OutPutLock
                Try
                    Dim szLine As String = String.Empty

                    'this is just common code written for the lock, so that output to screen cannot be thread busy

                    If m_bRunning Then

                        Select Case Me.m_eCommsMode
                            Case cExternalDevicesRec.eCommsMode.eTextFile

                                Dim dtNow As Date = Date.Now
                                ' The name is the app path, the year, the zero-padded month and
                                ' day, then _CCTV.txt, so month 3 becomes 03 and each day gets its
                                ' own file. The path is joined with no separator, so the file
                                ' lands inside the folder only when m_szAppPath ends with one.
                                Dim szFileName As String = m_szAppPath & dtNow.Year & dtNow.Month.ToString.PadLeft(2, "0"c) & dtNow.Day.ToString.PadLeft(2, "0"c) & "_CCTV.txt"
                                Dim objStream As IO.StreamWriter = cUtilities.OpenStreamWriter(szFileName, True, False)
                                If objStream Is Nothing = False Then
                                    If Me.m_arrLines Is Nothing = False Then
                                        For Each szLine In Me.m_arrLines
                                            Try
                                                objStream.Write(szLine & ControlChars.NewLine)
                                            Catch ex As Exception

                                            End Try
                                        Next
                                    End If
                                    cUtilities.CloseStreamWriter(objStream)
                                End If

                            Case cExternalDevicesRec.eCommsMode.eTCPIP
                                If Me.m_objSocket Is Nothing = False Then
                                    If Me.m_arrLines Is Nothing = False Then
                                        For Each szLine In Me.m_arrLines

                                            ' Each line is sent as its own UTF-8 byte array ending
                                            ' in a newline; the 2 second send timeout set when the
                                            ' socket was made bounds each Send.
                                            Dim yTemp() As Byte = cUtilities.ConvertStringToByteArray(szLine & ControlChars.NewLine, cUtilities.EncodingFormat.eUTF8)
                                            Try
                                                Me.m_objSocket.Send(yTemp)
                                            Catch ex As Exception
                                            End Try
                                        Next
                                    End If
                                End If

                            Case cExternalDevicesRec.eCommsMode.eSerial
                                If Me.m_objSerialPort Is Nothing = False Then

                                    ' A port closed after the item was queued makes this item
                                    ' write nothing.
                                    If Me.m_objSerialPort.IsOpen = True Then
                                        If Me.m_arrLines Is Nothing = False Then
                                            For Each szLine In Me.m_arrLines
                                                Dim yTemp() As Byte = cUtilities.ConvertStringToByteArray(szLine & ControlChars.NewLine, cUtilities.EncodingFormat.eUTF8)
                                                Try
                                                    Me.m_objSerialPort.Write(yTemp, 0, yTemp.Length)
                                                Catch ex As Exception


                                                End Try
                                            Next
                                        End If
                                    End If
                                End If
                        End Select
                    End If

                Catch ex As Exception

                End Try
            End SyncLock

        End Sub

        Private m_objSerialPort As cSerialPortEx = Nothing
        Private m_objSocket As System.Net.Sockets.Socket = Nothing
        Private m_arrLines As ArrayList = Nothing
        Private m_eCommsMode As cExternalDevicesRec.eCommsMode

        ''' <summary>
        ''' Starts a writer thread only when the item produced at least one line; otherwise nothing
        ''' runs.
        ''' </summary>
        Public Sub Start()

            'there must not be any busy waiting here otherwise everything will be held up
            'all task waiting must be done afterwards in the thread
            If Me.m_arrLines Is Nothing = False Then

                If Me.m_arrLines.Count > 0 Then

                    '25/11/16 if we are going to lock things, just put it all in a thread
                    'each output device is just put into a thread here

                    Dim objThread As New Threading.Thread(AddressOf Me.OutPutDisplay)
                    objThread.Name = "CCTV OutPutDisplay"
                    objThread.Start()

                End If

            End If

        End Sub

        Private m_szAppPath As String = String.Empty
        Private m_szIP As String = String.Empty
        Private m_iPort As Integer = 0
        ''' <summary>
        ''' Copies the device's references and builds the lines from the item's Journal with the
        ''' given width, location code and transaction; with a Nothing item m_arrLines stays
        ''' Nothing, so Start does nothing.
        ''' </summary>
        Public Sub New(ByRef objSerialPort As cSerialPortEx, ByRef objSocket As System.Net.Sockets.Socket, ByRef objItem As cTransItem, ByVal szLocationCode As String, ByVal objTrans As cTransaction, ByVal iWidth As Integer, ByVal eCommsMode As cExternalDevicesRec.eCommsMode, ByVal szAppPath As String, ByVal szIP As String, ByVal iPort As Integer)
            'set in this thread to save work in the invoking thread
            Me.m_objSerialPort = objSerialPort
            Me.m_objSocket = objSocket
            If objItem Is Nothing = False Then
                Me.m_arrLines = objItem.Journal(iWidth, szLocationCode, objTrans)
            End If
            Me.m_eCommsMode = eCommsMode
            Me.m_szAppPath = szAppPath

            Me.m_szIP = szIP
            Me.m_iPort = iPort

        End Sub

    End Class

    ''' <summary>
    ''' Connects a socket within a time limit by starting an asynchronous connect and waiting on an
    ''' event that the completion callback sets. Each instance serves one attempt, since Connect
    ''' closes the event when it finishes.
    ''' </summary>
    Public Class cTCPConnect
        Private m_objSocket As System.Net.Sockets.Socket = Nothing
        Private m_iTimeoutSeconds As Integer = 0
        Private m_objWaitHandle As Threading.AutoResetEvent
        Private m_bConnected As Boolean
        Private m_bTimeout As Boolean
        Private m_szError As String = String.Empty

        Private m_szIP As String = String.Empty
        Private m_iPort As Integer = 0

        ''' <summary>
        ''' Creates the socket when the caller passes Nothing and hands it back through the ByRef
        ''' parameter. The timeout is clamped so that below 1 becomes 3 and above 200 becomes 5: 0
        ''' gives 3, 500 gives 5, and 5 stays 5.
        ''' </summary>
        Public Sub New(ByRef objSocket As System.Net.Sockets.Socket, ByVal iTimeoutSeconds As Integer, ByVal szIP As String, ByVal iPort As Integer)
            If objSocket Is Nothing Then
                Try
                    objSocket = New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
                Catch ex As Exception
                    Me.m_szError = ex.Message
                    objSocket = Nothing
                End Try
            End If

            Me.m_objSocket = objSocket
            Me.m_szIP = szIP
            Me.m_iPort = iPort
            Me.m_iTimeoutSeconds = iTimeoutSeconds
            Me.m_bConnected = False
            Me.m_objWaitHandle = New Threading.AutoResetEvent(False)
            Me.m_szError = String.Empty
            If Me.m_iTimeoutSeconds < 1 Then Me.m_iTimeoutSeconds = 3
            If Me.m_iTimeoutSeconds > 200 Then Me.m_iTimeoutSeconds = 5
        End Sub


        ''' <summary>
        ''' Returns the flag stored by the callback; a missing socket, an unparsable IP, a failed
        ''' BeginConnect or a timeout all leave it False.
        ''' </summary>
        Public Function Connect() As Boolean
            Dim iAsyncResult As IAsyncResult = Nothing
            Dim bTimeOut As Boolean
            Dim objIPEndPoint As Net.IPEndPoint = Nothing
            If Me.m_objSocket Is Nothing = False Then
                Try
                    ' IPAddress.Parse accepts numeric addresses only, so a host name fails here
                    ' and no connect is attempted.
                    objIPEndPoint = New Net.IPEndPoint(Net.IPAddress.Parse(Me.m_szIP), Me.m_iPort)
                Catch ex As Exception
                    objIPEndPoint = Nothing
                    bTimeOut = True
                    Me.m_szError = "Failed To Parse IP: " & ex.Message
                End Try
                If objIPEndPoint Is Nothing = False Then
                    Try
                        iAsyncResult = Me.m_objSocket.BeginConnect(objIPEndPoint, AddressOf ConnectCompletedWithTimeout, Me.m_objSocket)
                    Catch ex As Exception

                    End Try

                    If iAsyncResult Is Nothing = False Then
                        Try
                            ' Waits the timeout in seconds times 1000 milliseconds, so 5 becomes
                            ' 5000; True from WaitOne means the callback signalled before the
                            ' limit.
                            bTimeOut = Not m_objWaitHandle.WaitOne(Me.m_iTimeoutSeconds * 1000, False)
                        Catch ex As Exception
                            bTimeOut = True
                            Me.m_szError = ex.Message
                        End Try

                        If bTimeOut = False Then
                            'give the callback a chance
                            Threading.Thread.Sleep(20)
                        Else
                            ' Marks the timeout so that a late callback does not signal the handle
                            ' closed below.
                            Me.m_bTimeout = True
                        End If
                    End If
                End If


            End If

            If Me.m_objWaitHandle Is Nothing = False Then
                Try
                    Me.m_objWaitHandle.Close()
                Catch ex As Exception

                End Try
            End If

            Return Me.m_bConnected
        End Function

        ''' <summary>
        ''' Runs when the asynchronous connect completes or fails; EndConnect raises any connect
        ''' error into m_szError, and m_bConnected is read from the socket afterwards.
        ''' </summary>
        Protected Sub ConnectCompletedWithTimeout(ByVal iResult As IAsyncResult)
            Try
                Dim objSocket As System.Net.Sockets.Socket = DirectCast(iResult.AsyncState, System.Net.Sockets.Socket)
                If objSocket Is Nothing = False Then
                    Try
                        objSocket.EndConnect(iResult)
                    Catch ex As Exception
                        Me.m_szError = ex.Message
                    End Try

                    Try
                        Me.m_bConnected = objSocket.Connected
                    Catch ex As Exception
                        Me.m_szError = ex.Message
                    End Try
                Else
                    Me.m_szError = "No Socket On Callback"
                End If
            Catch ex As Exception
                Me.m_szError = ex.Message
            End Try

            'give the waiting thread a chance to unlock

            If Me.m_bConnected = True Or Me.m_bConnected = False Then
                ' Signals even when the connect failed, so Connect stops waiting at once instead
                ' of running out the timeout; skipped once Connect has timed out.
                If Me.m_bTimeout = False Then
                    Try
                        Me.m_objWaitHandle.Set()
                    Catch ex As Exception

                    End Try
                End If
            End If


        End Sub

    End Class

    ''' <summary>
    ''' Carries the outcome of OpenSocket: whether the socket connected and any error text gathered;
    ''' Init reads only the connected flag.
    ''' </summary>
    Public Class cOpenSocketResult
        Public m_bConnected As Boolean
        Public m_szError As String
        Public Sub New()

        End Sub
    End Class

End Class
