' Turns characters that a keyboard-wedge device types into the application, or whole strings
' handed in, into reader events for magnetic cards, scanners and key tokens. Keys arrive through
' the Data property, or a whole string through ProcessString, and are put into m_szKeyboardStream.
' Each one moves the deadline m_dtDue KEYINPUTTIMEOUT milliseconds ahead and starts
' DetectKeyPressThread if no thread exists. That background loop polls every 100 ms and passes the
' buffer to ProcessStream when a terminator appears or the deadline passes. ProcessStream picks a
' decoder from the last character and the shape of the text, and decoders raise OnPacketRecieved
' through DoRaiseEvent and then empty the buffer with ClearTracks. Open stores the instance ID and
' path passed to every log call, and Close stops the background loop.
Imports System.Threading

#Region " class cKeyboardWedge "

Public Class cKeyboardWedge

#Region " class events "

    ''' <summary>
    ''' Kind of reader a packet is attributed to; DoRaiseEvent applies a comms-mode rule only to
    ''' eScanner, eDallasKeyOn, eDallasKeyOff, eMagCard and eProximityReader, so the other values
    ''' are raised only for serial input.
    ''' </summary>
    Public Enum ReaderTypes As Byte
        eUnknown = 0
        eMagCard = 1
        eScanner = 2
        eDallasKeyOn = 3
        eDallasKeyOff = 4
        eBioMetric = 5
        ePinEntry = 6
        eProximityReader = 7
    End Enum

    ''' <summary>
    ''' Event data carrying one character, fixed at construction.
    ''' </summary>
    Public Class WedgeKeyPressEventArgs
        Inherits EventArgs
        Private m_ch As Char
        Public ReadOnly Property GetChar() As Char
            Get
                Return m_ch
            End Get
        End Property
        Public Sub New(ByVal ch As Char)
            m_ch = ch
        End Sub
    End Class

    ''' <summary>
    ''' Event data for text that no decoder recognised.
    ''' </summary>
    Public Class UnHandledDataEventArgs
        Inherits EventArgs
        Private m_szData As String

        ''' <summary>
        ''' Null stored data reads back as an empty string, so handlers need no null check.
        ''' </summary>
        Public ReadOnly Property UnhandledData() As String
            Get
                If m_szData Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szData
                End If
            End Get
        End Property
        Public Sub New(ByVal szData As String)
            m_szData = String.Empty
            m_szData = szData
        End Sub
    End Class

    ''' <summary>
    ''' Event data for one decoded packet: the reader type plus up to three track strings.
    ''' </summary>
    Public Class PacketRecievedEventArgs
        Inherits EventArgs
        Private m_eSwipeType As ReaderTypes
        Private m_szTrack1Data As String = String.Empty
        Private m_szTrack2Data As String = String.Empty
        Private m_szTrack3Data As String = String.Empty

        Public ReadOnly Property SwipeType() As ReaderTypes
            Get
                Return m_eSwipeType
            End Get
        End Property

        ''' <summary>
        ''' Indexer over the three tracks: 1, 2 or 3 selects a track, any other index reads as empty
        ''' and a write to it is ignored. Null is stored as empty on write and read back as empty.
        ''' </summary>
        Default Public Property TrackData(ByVal iTrack As Integer) As String
            Get
                Dim szUse As String = String.Empty

                Select Case iTrack
                    Case 1 : szUse = m_szTrack1Data
                    Case 2 : szUse = m_szTrack2Data
                    Case 3 : szUse = m_szTrack3Data
                End Select

                If szUse Is Nothing Then
                    Return String.Empty
                Else
                    Return szUse
                End If
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = String.Empty
                Select Case iTrack
                    Case 1 : m_szTrack1Data = Value
                    Case 2 : m_szTrack2Data = Value
                    Case 3 : m_szTrack3Data = Value
                End Select
            End Set
        End Property

        ''' <summary>
        ''' Extracts a field from the track data. When track 1 begins with "B", its "^"-separated
        ''' parts longer than two characters are tried in order, each minus its first character,
        ''' stopping at the first result of 16 or more characters; e.g. "B1234567890123456^NAME^999"
        ''' gives "1234567890123456". If no part reaches 16, the last qualifying part is kept. If
        ''' that yields nothing, the text before "=" in track 2 is used, e.g. "1234567890123456=999"
        ''' gives "1234567890123456"; otherwise the result is empty.
        ''' </summary>
        Public ReadOnly Property NoneTypeOffset() As String
            Get
                Dim szOffset As String = String.Empty

                If Me.TrackData(1).Length > 1 Then
                    Dim aTrackParts() As String = Me.TrackData(1).Split("^")
                    If aTrackParts.Length > 0 Then
                        For Each szPart As String In aTrackParts
                            If szPart.Length > 2 Then
                                ' The "B" test reads the whole of track 1, not the current part,
                                ' so a track 1 not starting with "B" yields nothing here and the
                                ' track 2 rule applies.
                                If Mid(m_szTrack1Data, 1, 1) = "B" Then
                                    szOffset = Mid(szPart, 2)
                                    If szOffset.Length >= 16 Then Exit For
                                End If
                            End If
                        Next
                    End If
                End If

                If szOffset.Length = 0 Then
                    If Me.TrackData(2).Length > 1 Then
                        Dim aTrackParts() As String = Me.TrackData(2).Split("=")
                        ' Exactly one "=" is required; a track 2 with none or several gives an
                        ' empty result.
                        If aTrackParts.Length = 2 Then
                            szOffset = aTrackParts(0)
                        End If
                    End If
                End If

                Return szOffset
            End Get
        End Property

        ''' <summary>
        ''' Track arguments are stored as given; the TrackData getter turns null into empty on read.
        ''' </summary>
        Public Sub New(ByVal eSwipeType As ReaderTypes, ByVal szTrack1Data As String, ByVal szTrack2Data As String, ByVal szTrack3Data As String)
            m_eSwipeType = eSwipeType
            m_szTrack1Data = szTrack1Data
            m_szTrack2Data = szTrack2Data
            m_szTrack3Data = szTrack3Data
        End Sub
    End Class

    ''' <summary>
    ''' Display text for a reader type; both Dallas key states share one label, and any value
    ''' outside the enum reads "Unknown".
    ''' </summary>
    Public Shared Function SwipeTypeDescription(ByVal eSwipeType As ReaderTypes) As String
        Select Case eSwipeType
            Case ReaderTypes.eUnknown
                Return "Unknown"
            Case ReaderTypes.eMagCard
                Return "Mag Card"
            Case ReaderTypes.eScanner
                Return "Scanner"
            Case ReaderTypes.eDallasKeyOn
                Return "Dallas Key"
            Case ReaderTypes.eDallasKeyOff
                Return "Dallas Key"
            Case ReaderTypes.eBioMetric
                Return "BioMetric"
            Case ReaderTypes.ePinEntry
                Return "Pin Entry"
            Case ReaderTypes.eProximityReader
                Return "Proximity Reader"
            Case Else
                Return "Unknown"
        End Select
    End Function
#End Region

#Region " class variables "

    ''' <summary>
    ''' Characters collected since the last clear; the Data setter and ProcessString write it on the
    ''' caller's thread, while DetectKeyPressThread and the decoders it calls read and empty it.
    ''' </summary>
    Private m_szKeyboardStream As String = String.Empty
    Private m_szAppPath As String = String.Empty
    ''' <summary>
    ''' Time of the last key, string or clear.
    ''' </summary>
    Private m_iLastMS As DateTime
    ''' <summary>
    ''' Scratch buffer for the key text built in the backtick and apostrophe branches of
    ''' ProcessStream.
    ''' </summary>
    Private m_szData As String = String.Empty

    ''' <summary>
    ''' Milliseconds of quiet after the last character before the buffered stream counts as
    ''' complete.
    ''' </summary>
    Private Const KEYINPUTTIMEOUT As Integer = 400
    ''' <summary>
    ''' Deadline for the current input burst. Each character or string sets it to now plus
    ''' KEYINPUTTIMEOUT, and TimerNowDue compares against it.
    ''' </summary>
    Private m_dtDue As DateTime
    ''' <summary>
    ''' Background loop started on first input. Close clears it, as does a failed loop, and input
    ''' starts a new loop only while it is Nothing.
    ''' </summary>
    Private m_objDetectThread As Thread = Nothing

    Private Enum eThreadState
        eNotRunning
        eRunning
        eAbort
    End Enum

    ''' <summary>
    ''' Handshake between Close and DetectKeyPressThread: the loop sets eRunning when it starts and
    ''' eNotRunning when it exits, and Close sets eAbort to end it and then waits for eNotRunning.
    ''' </summary>
    Private m_eKeyboardInputThreadState As eThreadState = eThreadState.eNotRunning

    ''' <summary>
    ''' Stream layout chosen per chunk in the carriage-return branch of ProcessStream; eISO is the
    ''' default.
    ''' </summary>
    Private Enum eMagFormat As Byte
        eISO
        eVCT
        ePoindusPosDallas
    End Enum

#End Region

#Region " class public property "

    ''' <summary>
    ''' Set by Open.
    ''' </summary>
    Private m_bOpen As Boolean = False

#End Region

#Region " class properties "

    Private m_szInstanceID As String = String.Empty
    ''' <summary>
    ''' Comms modes read by DoRaiseEvent: a packet of a given reader type is raised only when that
    ''' reader's mode is eKeyboard, unless it came from serial input.
    ''' </summary>
    Private m_eMSRCommsMode As cExternalDevicesRec.eCommsMode
    Private m_eProximityCommsMode As cExternalDevicesRec.eCommsMode
    Private m_eScanner1CommsMode As cExternalDevicesRec.eCommsMode
    Private m_eScanner2CommsMode As cExternalDevicesRec.eCommsMode
    Private m_eDallasCommsMode As cExternalDevicesRec.eCommsMode
    Private m_bProximityReadCardSerialAsHex As Boolean

#End Region

#Region " class events "

    ''' <summary>
    ''' Raised only by the Data setter, when a new key arrives after the deadline and stale text is
    ''' discarded.
    ''' </summary>
    Public Event OnBufferCleared(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' Raised only by ProcessStream, for a packet of exactly one character.
    ''' </summary>
    Public Event OnKeyPress(ByVal sender As Object, ByVal e As cKeyboardInput.KeyPressEventArgs)
    ''' <summary>
    ''' Raised through DispatchUnhandledStream with text that no decoder claimed.
    ''' </summary>
    Public Event OnUnHandledData(ByVal sender As Object, ByVal e As cKeyboardInput.UnHandledDataEventArgs)
    ''' <summary>
    ''' Raised through DoRaiseEvent for decoded packets.
    ''' </summary>
    Public Event OnPacketRecieved(ByVal sender As Object, ByVal e As cKeyboardInput.PacketRecievedEventArgs)

#End Region

#Region "MSRCommsMode As cExternalDevicesRec.eCommsMode"

    ''' <summary>
    ''' Mode that DoRaiseEvent checks for eMagCard packets.
    ''' </summary>
    Public Property MSRCommsMode() As cExternalDevicesRec.eCommsMode
        Get
            Return m_eMSRCommsMode
        End Get
        Set(ByVal value As cExternalDevicesRec.eCommsMode)
            m_eMSRCommsMode = value
        End Set
    End Property

#End Region

#Region "ProximityCommsMode As cExternalDevicesRec.eCommsMode"

    ''' <summary>
    ''' Mode that DoRaiseEvent checks for eProximityReader packets.
    ''' </summary>
    Public Property ProximityCommsMode() As cExternalDevicesRec.eCommsMode
        Get
            Return m_eProximityCommsMode
        End Get
        Set(ByVal value As cExternalDevicesRec.eCommsMode)
            m_eProximityCommsMode = value
        End Set
    End Property

#End Region

#Region "ProximityReadCardSerialAsHex As Boolean"

    Public Property ProximityReadCardSerialAsHex() As Boolean
        Get
            Return m_bProximityReadCardSerialAsHex
        End Get
        Set(ByVal value As Boolean)
            m_bProximityReadCardSerialAsHex = value
        End Set
    End Property

#End Region

#Region "Scanner1CommsMode As cExternalDevicesRec.eCommsMode"

    ''' <summary>
    ''' Either scanner mode being eKeyboard is enough for eScanner packets to be raised.
    ''' </summary>
    Public Property Scanner1CommsMode() As cExternalDevicesRec.eCommsMode
        Get
            Return m_eScanner1CommsMode
        End Get
        Set(ByVal value As cExternalDevicesRec.eCommsMode)
            m_eScanner1CommsMode = value
        End Set
    End Property

#End Region

#Region "Scanner2CommsMode As cExternalDevicesRec.eCommsMode"

    Public Property Scanner2CommsMode() As cExternalDevicesRec.eCommsMode
        Get
            Return m_eScanner2CommsMode
        End Get
        Set(ByVal value As cExternalDevicesRec.eCommsMode)
            m_eScanner2CommsMode = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Empties the buffer and logs its length when it held text; a null buffer is reset to empty
    ''' without logging.
    ''' </summary>
    Public Sub Flush()
        If m_szKeyboardStream IsNot Nothing Then
            If m_szKeyboardStream.Length > 0 Then
                cLog.Log(m_szAppPath, cLog.eLogType.eKeyboardInput, "Flush Len: " & m_szKeyboardStream.Length)
                m_szKeyboardStream = String.Empty
            End If
        Else
            m_szKeyboardStream = String.Empty
        End If
    End Sub

#Region "DallasCommsMode As cExternalDevicesRec.eCommsMode"

    ''' <summary>
    ''' Mode that DoRaiseEvent checks for both eDallasKeyOn and eDallasKeyOff packets.
    ''' </summary>
    Public Property DallasCommsMode() As cExternalDevicesRec.eCommsMode
        Get
            Return m_eDallasCommsMode
        End Get
        Set(ByVal value As cExternalDevicesRec.eCommsMode)
            m_eDallasCommsMode = value
        End Set
    End Property

#End Region

#Region "IsOpen As Boolean"

    ''' <summary>
    ''' True once Open has run; Close does not reset it.
    ''' </summary>
    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return m_bOpen
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Stops the background loop. The state flag is set to eAbort so the loop ends at its next
    ''' check, and then the thread is passed to cUtilities.ThreadAbort. Unless the application is
    ''' exiting, it waits in 500 ms steps for the loop to report eNotRunning and gives up after 21
    ''' sleeps (about 10.5 s). It then drops the thread reference so the next input creates a new
    ''' one.
    ''' </summary>
    Public Sub Close(ByVal bAppExit As Boolean)
        If m_eKeyboardInputThreadState <> eThreadState.eNotRunning Then
            m_eKeyboardInputThreadState = eThreadState.eAbort
        End If
        If m_objDetectThread IsNot Nothing Then
            cUtilities.ThreadAbort(m_objDetectThread)
            Dim iCount As Integer = 0
            If bAppExit = False Then
                While m_eKeyboardInputThreadState <> eThreadState.eNotRunning
                    System.Threading.Thread.Sleep(500)
                    iCount += 1
                    If iCount > 20 Then Exit While
                End While
            End If
            m_objDetectThread = Nothing
        Else
            ' With no thread there is nothing to wait for, so the flag goes straight back to
            ' eNotRunning.
            m_eKeyboardInputThreadState = eThreadState.eNotRunning
        End If
    End Sub

    ''' <summary>
    ''' Records the instance ID and application path used in log calls. It always returns True, and
    ''' a second call only replaces those two values.
    ''' </summary>
    Public Function Open(ByVal szInstanceID As String, ByVal szAppPath As String) As Boolean
        m_szInstanceID = szInstanceID
        m_szAppPath = szAppPath

        If m_bOpen = False Then m_bOpen = True
        Return m_bOpen
    End Function

    ''' <summary>
    ''' True when the text holds any track sentinel or separator (%, ^, ? or =).
    ''' DetectKeyPressThread then ignores early terminators, so card text is processed only once
    ''' input has gone quiet.
    ''' </summary>
    Private Function ContainsMagChars(ByVal szStream As String) As Boolean
        Dim bMagStripe As Boolean = False
        For Each ch As Char In szStream
            Select Case ch
                Case "%"c : bMagStripe = True
                Case "^"c : bMagStripe = True
                Case "?"c : bMagStripe = True
                Case "="c : bMagStripe = True
            End Select
            If bMagStripe Then Exit For
        Next
        Return bMagStripe
    End Function

    ''' <summary>
    ''' Raises OnPacketRecieved when the comms mode for the reader type is eKeyboard, or always when
    ''' bFromSerial is set. Types with no mode rule, such as eUnknown or ePinEntry, are raised only
    ''' for serial input. Returns whether the event was raised.
    ''' </summary>
    Private Function DoRaiseEvent(ByVal eSwipeType As ReaderTypes, ByVal szTrack1Data As String, ByVal szTrack2Data As String, ByVal szTrack3Data As String, ByVal bFromSerial As Boolean) As Boolean
        Dim bRaise As Boolean = False

        Select Case eSwipeType
            Case ReaderTypes.eScanner
                If Scanner1CommsMode = cExternalDevicesRec.eCommsMode.eKeyboard Then bRaise = True
                If Scanner2CommsMode = cExternalDevicesRec.eCommsMode.eKeyboard Then bRaise = True
            Case ReaderTypes.eDallasKeyOff
                If DallasCommsMode = cExternalDevicesRec.eCommsMode.eKeyboard Then bRaise = True
            Case ReaderTypes.eDallasKeyOn
                If DallasCommsMode = cExternalDevicesRec.eCommsMode.eKeyboard Then bRaise = True
            Case ReaderTypes.eMagCard
                If MSRCommsMode = cExternalDevicesRec.eCommsMode.eKeyboard Then bRaise = True
            Case ReaderTypes.eProximityReader
                If ProximityCommsMode = cExternalDevicesRec.eCommsMode.eKeyboard Then bRaise = True
        End Select
        If bFromSerial Then
            bRaise = True
        End If

        If bRaise Then
            RaiseEvent OnPacketRecieved(Me, New cKeyboardInput.PacketRecievedEventArgs(eSwipeType, szTrack1Data, szTrack2Data, szTrack3Data))
        End If
        Return bRaise
    End Function

    ''' <summary>
    ''' Decodes track text ending in "?": "%" starts track 1, ";" starts track 2, "+" starts track
    ''' 3, and each "?" stores the text gathered for the current track. For example
    ''' "%B12^AB?;34=56?" gives track 1 "B12^AB" and track 2 "34=56". Characters before the first
    ''' start sentinel are dropped. If no start sentinel appears, or the last character is not "?",
    ''' the whole chunk is raised as scanner data. Every branch clears the buffer afterwards.
    ''' </summary>
    Private Sub DecodeISO(ByVal ChArray() As Char, ByVal lStreamLen As Long, ByVal szCurrentStream As String, ByVal bFromSerial As Boolean)
        cLog.Log(m_szAppPath, cLog.eLogType.eKeyboardInput, "In DecodeISO CurrentStream Len: " & szCurrentStream.Length)

        ' lStreamLen is the index of the last character, so this tests the end sentinel.
        If ChArray(lStreamLen) = "?" Then

            Dim eTrack As Integer = 0
            Dim TmpCh As Char

            Dim szWrkData As String = String.Empty
            Dim szTrack1 As String = String.Empty
            Dim szTrack2 As String = String.Empty
            Dim szTrack3 As String = String.Empty

            ' Mid is 1-based, so the loop runs from 1 to Length.
            For i As Integer = 1 To szCurrentStream.Length
                TmpCh = CChar(Mid(szCurrentStream, i, 1))
                Select Case TmpCh
                    Case "%"c
                        eTrack = 1
                        szWrkData = String.Empty
                    Case ";"c
                        eTrack = 2
                        szWrkData = String.Empty
                    Case "+"c
                        eTrack = 3
                        szWrkData = String.Empty
                    Case "?"c
                        If eTrack = 1 Then
                            szTrack1 = szWrkData
                            szWrkData = String.Empty
                        End If
                        If eTrack = 2 Then
                            szTrack2 = szWrkData
                            szWrkData = String.Empty
                        End If
                        If eTrack = 3 Then
                            szTrack3 = szWrkData
                            szWrkData = String.Empty
                        End If
                    Case Else
                        ' Text after a track's "?" is still gathered for that track, but it is
                        ' stored only if another "?" follows before the next start sentinel.
                        If eTrack > 0 Then
                            szWrkData += TmpCh
                        End If
                End Select
            Next

            ' eTrack keeps its last value, so it is 0 only when no "%", ";" or "+" appeared.
            If eTrack = 0 Then
                cLog.Log(m_szAppPath, cLog.eLogType.eKeyboardInput, "Out DecodeISO No Tracks1 Len: " & szCurrentStream.Length)
                DoRaiseEvent(ReaderTypes.eScanner, szCurrentStream, String.Empty, String.Empty, bFromSerial)
                ClearTracks()
            Else
                cLog.Log(m_szAppPath, cLog.eLogType.eKeyboardInput, "Out DecodeISO Len 1: " & szTrack1.Length & " 2: " & szTrack2.Length & " 3: " & szTrack3.Length & " Tracks: " & CStr(eTrack))
                DoRaiseEvent(ReaderTypes.eMagCard, szTrack1, szTrack2, szTrack3, bFromSerial)
                ClearTracks()
            End If
        Else
            cLog.Log(m_szAppPath, cLog.eLogType.eKeyboardInput, "Out DecodeISO No Tracks2 Len: " & szCurrentStream.Length)
            DoRaiseEvent(ReaderTypes.eScanner, szCurrentStream, String.Empty, String.Empty, bFromSerial)
            ClearTracks()
        End If
    End Sub

    ''' <summary>
    ''' Background loop that decides when buffered input is complete. Every 100 ms, once the
    ''' deadline has passed, buffered text goes to ProcessStream with clearing of unrecognised text
    ''' turned on, and an empty buffer just moves the deadline on. Before the deadline, text
    ''' containing a carriage return, backtick or apostrophe anywhere is processed early with
    ''' clearing off, unless it holds card characters. bFromSerial stays False here, so every event
    ''' must pass the comms-mode rule in DoRaiseEvent.
    ''' </summary>
    Private Sub DetectKeyPressThread()
        Dim bFromSerial As Boolean = False
        Dim bFailed As Boolean = False
        cLog.Log(m_szAppPath, cLog.eLogType.eKeyboardInput, "** IN DETECT KEYPRESS THREAD ** " & m_szInstanceID)
        m_eKeyboardInputThreadState = eThreadState.eRunning
        ' Terminators that allow processing before the timeout; ProcessStream also reads the last
        ' character to pick a decoder.
        Dim chDelim(2) As Char
        chDelim(0) = Chr(13)
        chDelim(1) = "`"c
        chDelim(2) = "'"c

        Try
            Do While m_eKeyboardInputThreadState = eThreadState.eRunning
                If TimerNowDue(m_dtDue, KEYINPUTTIMEOUT) = True Then

                    If m_szKeyboardStream.Length > 0 Then
                        ProcessStream(m_szKeyboardStream, True, bFromSerial)
                    Else
                        m_dtDue = Now.AddMilliseconds(KEYINPUTTIMEOUT)
                    End If

                Else
                    If m_szKeyboardStream.Length > 0 Then
                        If m_szKeyboardStream.IndexOfAny(chDelim) <> -1 Then
                            If Not ContainsMagChars(m_szKeyboardStream) Then
                                ' If ProcessStream leaves the text in place, it is retried every
                                ' 100 ms until the deadline, then passed once more with clearing
                                ' on.
                                ProcessStream(m_szKeyboardStream, False, bFromSerial)
                            End If
                        End If
                    End If
                End If
                System.Threading.Thread.Sleep(100)
            Loop
        Catch ex As Exception
            ' bFailed is set only when the exception came while the loop was meant to be running,
            ' not during an abort from Close.
            bFailed = (m_eKeyboardInputThreadState = eThreadState.eRunning)
            m_eKeyboardInputThreadState = eThreadState.eNotRunning
        Finally
            m_eKeyboardInputThreadState = eThreadState.eNotRunning
        End Try
        m_eKeyboardInputThreadState = eThreadState.eNotRunning
        ' Lets the next key or string start a fresh thread.
        If bFailed Then m_objDetectThread = Nothing
        cLog.Log(m_szAppPath, cLog.eLogType.eKeyboardInput, "** OUT DETECT KEYPRESS THREAD ** " & m_szInstanceID)
    End Sub

    ''' <summary>
    ''' Empties the buffer and stamps the time of the clear; decoders call it after raising their
    ''' event.
    ''' </summary>
    Private Sub ClearTracks()
        Flush()
        m_iLastMS = Date.Now
    End Sub

    ''' <summary>
    ''' True when the deadline has passed, and also when it lies more than iMilliSeconds + 1 ms
    ''' ahead. Because deadlines here are always set to now plus KEYINPUTTIMEOUT, that second case
    ''' means the clock moved backwards. E.g. a deadline set 400 ms ahead followed by a 10 s clock
    ''' step back leaves about 10 400 ms remaining, well over 401, so the input is treated as timed
    ''' out.
    ''' </summary>
    Private Function TimerNowDue(ByRef dtNextTime As DateTime, ByVal iMilliSeconds As Integer) As Boolean
        Dim dtNow As DateTime
        Try
            dtNow = Date.Now()
        Catch ex As Exception
            Return False
        End Try

        Dim tsDiff As TimeSpan = dtNextTime - dtNow

        If dtNow >= dtNextTime Then
            TimerNowDue = True
        ElseIf tsDiff.TotalMilliseconds < 0 Then
            TimerNowDue = True
        ElseIf tsDiff.TotalMilliseconds > iMilliSeconds + 1 Then
            TimerNowDue = True
        Else
            TimerNowDue = False
        End If
    End Function

    ''' <summary>
    ''' Feeds a complete string as if it had been typed. Anything already buffered is discarded
    ''' without an unhandled event, and the string replaces the buffer. The deadline restarts, so
    ''' the background loop processes the string when it finds a terminator or after KEYINPUTTIMEOUT
    ''' ms with no further input.
    ''' </summary>
    Public Sub ProcessString(ByVal szData As String)
        Flush()
        ' Flush has already emptied the buffer; ClearTracks also stamps the last-input time.
        ClearTracks()

        Dim iDateTime As DateTime = Date.Now
        Dim iMSDiff As Long = iDateTime.Subtract(m_iLastMS).TotalMilliseconds
        m_iLastMS = iDateTime
        m_dtDue = Now.AddMilliseconds(KEYINPUTTIMEOUT)

        m_szKeyboardStream = szData

        'start a thread to detect the end of the barcode
        If m_objDetectThread Is Nothing Then
            m_objDetectThread = New Thread(AddressOf DetectKeyPressThread)
            m_objDetectThread.Name = "DetectKeyPressThread"
            m_objDetectThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' Takes one key press from a form's KeyPress handler. If the previous burst's deadline has
    ''' passed with text still buffered, the loop has not yet picked that text up. It is then
    ''' reported as unhandled, OnBufferCleared is raised and the buffer is emptied before the new
    ''' key starts a fresh burst. Each key moves the deadline to now plus KEYINPUTTIMEOUT, so keys
    ''' less than 400 ms apart build one stream.
    ''' </summary>
    Public WriteOnly Property Data() As System.Windows.Forms.KeyPressEventArgs
        Set(ByVal Value As System.Windows.Forms.KeyPressEventArgs)

            If TimerNowDue(m_dtDue, KEYINPUTTIMEOUT) = True Then
                ' timer has expired, so clear the tracks
                If m_szKeyboardStream.Length > 0 Then
                    cLog.Log(m_szAppPath, cLog.eLogType.eKeyboardInput, "Timer Expired Stream Len: " & m_szKeyboardStream.Length)
                    DispatchUnhandledStream(m_szKeyboardStream, "Data")
                    RaiseEvent OnBufferCleared(Me, EventArgs.Empty)
                    ClearTracks()

                End If
            End If

            Dim iDateTime As DateTime = Date.Now
            Dim iMSDiff As Long = iDateTime.Subtract(m_iLastMS).TotalMilliseconds
            m_iLastMS = iDateTime
            m_dtDue = Now.AddMilliseconds(KEYINPUTTIMEOUT)
            m_szKeyboardStream &= CStr(Value.KeyChar)

            'start a thread to detect the end of the barcode
            If m_objDetectThread Is Nothing Then
                m_objDetectThread = New Thread(AddressOf DetectKeyPressThread)
                m_objDetectThread.Name = "DetectKeyPressThread"
                m_objDetectThread.Start()
            End If

        End Set
    End Property

    ''' <summary>
    ''' Decodes a key-token chunk in the shape ProcessStream checks: first character "a" or "u",
    ''' second a double quote, last "?", and at least 10 characters. "a" raises eDallasKeyOn with
    ''' every character from index 2 onward except "?" and carriage return; e.g. a, double quote,
    ''' "12345678", "?" gives "12345678". "u" raises eDallasKeyOff with empty tracks. Any other
    ''' first character returns without raising an event or clearing the buffer.
    ''' </summary>
    Private Sub DecodePoindusDallas(ByVal ChArray() As Char, ByVal lStreamLen As Long, ByVal szCurrentStream As String, ByVal bFromSerial As Boolean)
        Dim ch As Char
        Dim szKey As String = String.Empty
        Dim iState As Integer = 0
        Dim iPosDallas As Byte = 0 ' 1 = On, 2 = Off

        cLog.Log(m_szAppPath, cLog.eLogType.eKeyboardInput, "In DecodePoindusDallas CurrentStream Len: " & szCurrentStream.Length)

        For x As Integer = 0 To ChArray.Length - 1
            ch = ChArray(x)
            If x = 0 Then
                If ch = "a"c Then iPosDallas = 1
                If ch = "u"c Then iPosDallas = 2
            End If
            If x >= 2 Then
                If ch <> "?"c AndAlso ch <> ControlChars.Cr Then
                    szKey &= CStr(ch)
                End If
            End If
        Next

        If iPosDallas = 1 Then
            DoRaiseEvent(ReaderTypes.eDallasKeyOn, szKey, String.Empty, String.Empty, bFromSerial)
            ClearTracks()
        ElseIf iPosDallas = 2 Then
            DoRaiseEvent(ReaderTypes.eDallasKeyOff, String.Empty, String.Empty, String.Empty, bFromSerial)
            ClearTracks()
        Else
            Return
        End If
    End Sub

    ''' <summary>
    ''' Decodes one buffered stream by its final character. ETX goes to DecodeToshiba, and a
    ''' carriage return goes to the chunked card, key and scanner decoders. Backtick and apostrophe
    ''' go to the tilde-prefixed key formats. Any other terminator is reported as unhandled when
    ''' bClearIfNotHandled is set, and otherwise stays buffered for a later pass.
    ''' </summary>
    Public Sub ProcessStream(ByVal szStream As String, ByVal bClearIfNotHandled As Boolean, ByVal bFromSerial As Boolean)
        If szStream Is Nothing Then Exit Sub

        Dim szWholePacket As String = szStream
        Dim TmpCh As Char
        Dim iFormat As eMagFormat = eMagFormat.eISO

        ' A trailing CR LF loses only the LF, leaving the carriage return as the terminator tested
        ' below.
        If szStream.Length >= 2 Then
            If Mid(szStream, szStream.Length - 1, 2) = vbCrLf Then
                szStream = Mid(szStream, 1, szStream.Length - 1)
                cLog.Log(m_szAppPath, cLog.eLogType.eKeyboardInput, "In ProcessStream Ends in vbCrLf")
            End If
        End If

        ' ChArray keeps the terminator while szStream drops it; e.g. "%B1?" followed by a carriage
        ' return leaves szStream "%B1?" and TmpCh the carriage return.
        Dim ChArray() As Char = szStream.ToCharArray
        If ChArray.Length > 0 Then
            TmpCh = ChArray(ChArray.Length - 1)
            szStream = Mid(szStream, 1, szStream.Length - 1)
        End If

        ' With an empty stream TmpCh stays Chr(0), so Asc gives 0.
        cLog.Log(m_szAppPath, cLog.eLogType.eKeyboardInput, "In ProcessStream Len " & ChArray.Length & " Last: " & Asc(TmpCh) & " Orig Len: " & szWholePacket.Length)

        ' An empty remainder means the packet was one character, an empty string or a lone CR LF;
        ' those cases are handled after the Select.
        If szStream.Length >= 1 Then

            Select Case TmpCh

                Case Chr(3)
                    ' Toshiba
                    DecodeToshiba(ChArray, bFromSerial)
                    Exit Sub

                Case ControlChars.Cr
                    Dim szStreamUp As String = szStream
                    If szStreamUp.Length > 0 Then
                        ChArray = szStreamUp.ToCharArray
                        If ChArray.Length >= 1 Then

                            Dim objStreams As New ArrayList
                            Dim szChunk As String = String.Empty
                            Dim lStreamLen As Integer
                            Dim bIsStreams As Boolean = False

                            lStreamLen = ChArray.Length - 1
                            If ChArray.Length >= 10 Then
                                ' When the whole text has the key-token shape, it can hold several
                                ' packets separated by carriage returns, so it is split; any other
                                ' text is one chunk.
                                If (ChArray(0) = "a"c Or ChArray(0) = "u"c) AndAlso ChArray(1) = """"c AndAlso ChArray(lStreamLen) = "?" Then
                                    bIsStreams = True
                                End If
                            End If

                            If bIsStreams Then
                                For Each ch As Char In ChArray
                                    If ch = ControlChars.Cr Then
                                        objStreams.Add(szChunk)
                                        szChunk = String.Empty
                                    Else
                                        szChunk &= ch
                                    End If
                                Next
                            Else
                                szChunk = szStreamUp
                            End If

                            ' Text after the last carriage return becomes the final chunk.
                            If szChunk.Length > 0 Then
                                objStreams.Add(szChunk)
                                szChunk = String.Empty
                            End If

                            For Each szSmallStream As String In objStreams
                                If szSmallStream IsNot Nothing Then
                                    If szSmallStream.Length > 0 Then
                                        ChArray = szSmallStream.ToCharArray
                                        lStreamLen = ChArray.Length - 1

                                        ' Chunks of one or two characters go straight out as
                                        ' scanner data.
                                        If lStreamLen > 1 Then
                                            'Non Spec
                                            If ChArray(lStreamLen) <> "?" Then
                                                If ChArray(0) = "?" Then iFormat = eMagFormat.eVCT
                                                If ChArray(0) = "%" Then iFormat = eMagFormat.eVCT
                                                If ChArray(0) = "^" Then iFormat = eMagFormat.eVCT
                                            End If
                                            ' The key-token shape takes precedence over the VCT
                                            ' choice.
                                            If ChArray.Length >= 10 Then
                                                If (ChArray(0) = "a"c Or ChArray(0) = "u"c) AndAlso ChArray(1) = """"c AndAlso ChArray(lStreamLen) = "?" Then
                                                    iFormat = eMagFormat.ePoindusPosDallas
                                                End If
                                            End If

                                            Select Case iFormat
                                                Case eMagFormat.eVCT : DecodeVCT(ChArray, lStreamLen, szSmallStream, bFromSerial)
                                                Case eMagFormat.ePoindusPosDallas : DecodePoindusDallas(ChArray, lStreamLen, szSmallStream, bFromSerial)
                                                Case Else : DecodeISO(ChArray, lStreamLen, szSmallStream, bFromSerial)
                                            End Select
                                        Else
                                            cLog.Log(m_szAppPath, cLog.eLogType.eKeyboardInput, "In ProcessStream Send Scanner Len: " & szSmallStream.Length)
                                            DoRaiseEvent(ReaderTypes.eScanner, szSmallStream, String.Empty, String.Empty, bFromSerial)
                                            ClearTracks()
                                        End If
                                    End If
                                End If
                            Next

                            Exit Sub
                        Else
                            cLog.Log(m_szAppPath, cLog.eLogType.eKeyboardInput, "In ProcessStream ChArray.Length < 2")
                        End If
                    Else
                        cLog.Log(m_szAppPath, cLog.eLogType.eKeyboardInput, "In ProcessStream szStream.Length = 0")
                    End If

                ' Six leading "~" are required. Otherwise the text is reported as unhandled when
                ' clearing is on, and Exit Select reaches the Exit Sub below. With them, every "~"
                ' and "`" is removed and each space-backspace pair is dropped. No text left raises
                ' eDallasKeyOff; otherwise, e.g. "~~~~~~ABCD" before the backtick raises
                ' eDallasKeyOn with "ABCD". Text shorter than six characters is cleared without
                ' any event.
                Case "`"c
                    ' Poindus
                    Dim szStreamUp As String = szStream
                    If szStreamUp.Length >= 6 Then
                        Dim ch As String = String.Empty
                        Dim bFound As Boolean = False
                        For i As Integer = 1 To 6
                            ch = Mid(szStreamUp, i, 1)
                            If ch <> "~"c Then
                                bFound = True
                                Exit For
                            End If
                        Next
                        If bFound Then
                            If bClearIfNotHandled Then
                                DispatchUnhandledStream(szWholePacket, "ProcessStream1")
                                Flush()
                            End If
                            Exit Select
                        End If

                        m_szData = String.Empty
                        For i As Integer = 1 To szStreamUp.Length
                            ch = Mid(szStreamUp, i, 1)
                            If ch <> "~"c AndAlso ch <> "`" Then
                                m_szData &= ch
                            End If
                        Next

                        Dim sz3 As String = " " & Chr(8)
                        m_szData = m_szData.Replace(sz3, String.Empty)

                        If m_szData.Length = 0 Then
                            DoRaiseEvent(ReaderTypes.eDallasKeyOff, String.Empty, String.Empty, String.Empty, bFromSerial)
                            ClearTracks()
                        Else
                            DoRaiseEvent(ReaderTypes.eDallasKeyOn, m_szData, String.Empty, String.Empty, bFromSerial)
                            ClearTracks()
                        End If
                        Exit Sub
                    End If

                    ClearTracks()
                    Exit Sub

                ' Same tilde rule as the backtick branch, except that space-backspace pairs are
                ' kept. Text shorter than six characters is reported as unhandled when clearing is
                ' on, rather than silently dropped.
                Case "'"c
                    ' Wignall
                    Dim szStreamUp As String = szStream

                    If szStreamUp.Length >= 6 Then

                        Dim ch As String = String.Empty
                        Dim bFound As Boolean = False
                        For i As Integer = 1 To 6
                            ch = Mid(szStreamUp, i, 1)
                            If ch <> "~"c Then
                                bFound = True
                                Exit For
                            End If
                        Next
                        If bFound Then
                            If bClearIfNotHandled Then
                                DispatchUnhandledStream(szWholePacket, "ProcessStream1")
                                Flush()
                            End If
                            Exit Select
                        End If

                        m_szData = String.Empty
                        For i As Integer = 1 To szStreamUp.Length
                            ch = Mid(szStreamUp, i, 1)
                            If ch <> "~"c AndAlso ch <> "'"c Then
                                m_szData &= ch
                            End If
                        Next

                        If m_szData.Length = 0 Then
                            DoRaiseEvent(ReaderTypes.eDallasKeyOff, String.Empty, String.Empty, String.Empty, bFromSerial)
                            ClearTracks()
                        Else
                            DoRaiseEvent(ReaderTypes.eDallasKeyOn, m_szData, String.Empty, String.Empty, bFromSerial)
                            ClearTracks()
                        End If
                        Exit Sub
                    End If

                    If bClearIfNotHandled Then
                        DispatchUnhandledStream(szWholePacket, "ProcessStream1")
                        Flush()
                    End If
                    Exit Sub

                Case Else
                    ' With clearing off, the text stays buffered so that more input can complete
                    ' it.
                    If bClearIfNotHandled Then
                        DispatchUnhandledStream(szWholePacket, "ProcessStream1")
                        Flush()
                    End If
            End Select

            Exit Sub
        End If

        ' A one-character packet is a plain key press, e.g. a lone "5" raises OnKeyPress with "5".
        ' Anything else that reaches here is reported as unhandled.
        If szWholePacket.Length = 1 Then
            RaiseEvent OnKeyPress(Me, New cKeyboardInput.KeyPressEventArgs(TmpCh))
        Else
            DispatchUnhandledStream(szWholePacket, "ProcessStream2")
        End If

        ClearTracks()
    End Sub

    ''' <summary>
    ''' Logs the source label and length, then raises OnUnHandledData; null or empty text raises
    ''' nothing.
    ''' </summary>
    Private Sub DispatchUnhandledStream(ByVal szData As String, ByVal szFrom As String)
        If szData IsNot Nothing Then
            If szData.Length > 0 Then
                cLog.Log(m_szAppPath, cLog.eLogType.eKeyboardInput, "In DispatchUnhandledStream From: " & szFrom & " Data Len: " & szData.Length)
                RaiseEvent OnUnHandledData(Me, New cKeyboardInput.UnHandledDataEventArgs(szData))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Decodes framed track text. STX arms the parser, and a "{", "|" or "}" right after it opens
    ''' track 1, 2 or 3; ETX stores the open track and re-arms. E.g. STX "{B12" ETX STX "|34" ETX
    ''' gives track 1 "B12" and track 2 "34". A track still open at the end is stored as is, except
    ''' that a lone "E" becomes empty. If no track was opened, the whole array, ETX included, goes
    ''' out as scanner data. Always returns True.
    ''' </summary>
    Private Function DecodeToshiba(ByVal ChArray() As Char, ByVal bFromSerial As Boolean) As Boolean

        Dim TmpCh As Char
        Dim lStreamLen As Integer

        Dim szWrkData As String = String.Empty
        Dim Tracks As Integer = 0

        Dim szTrack1 As String = String.Empty
        Dim szTrack2 As String = String.Empty
        Dim szTrack3 As String = String.Empty

        Dim bOK As Boolean = True

        Dim bWantStx As Boolean = True
        Dim bIsCtl As Boolean = False

        ' Starting disarmed means a track marker counts only after an STX.
        bWantStx = False

        cLog.Log(m_szAppPath, cLog.eLogType.eKeyboardInput, "In DeccodeToshiba Len " & ChArray.Length & " FromSerial: " & bFromSerial)

        For lStreamLen = 0 To ChArray.Length - 1
            TmpCh = ChArray(lStreamLen)

            bIsCtl = False
            Select Case TmpCh
                Case Chr(2) : bWantStx = True : bIsCtl = True
                ' A marker seen while disarmed is ordinary data for the open track.
                Case "{"c : If bWantStx Then Tracks = 1 : szWrkData = String.Empty : bIsCtl = True : bWantStx = False
                Case "|"c : If bWantStx Then Tracks = 2 : szWrkData = String.Empty : bIsCtl = True : bWantStx = False
                Case "}"c : If bWantStx Then Tracks = 3 : szWrkData = String.Empty : bIsCtl = True : bWantStx = False
                Case Chr(3)
                    Select Case Tracks
                        Case 1 : szTrack1 = szWrkData : szWrkData = String.Empty : bIsCtl = True
                        Case 2 : szTrack2 = szWrkData : szWrkData = String.Empty : bIsCtl = True
                        Case 3 : szTrack3 = szWrkData : szWrkData = String.Empty : bIsCtl = True
                    End Select
                    bWantStx = True
            End Select

            If bIsCtl = False Then
                If Tracks > 0 Then szWrkData &= CStr(TmpCh)
            End If
        Next

        If szWrkData.Length > 0 Then

            If Tracks = 1 Then
                If szWrkData.Length = 1 Then If szWrkData = "E" Then szWrkData = String.Empty
                szTrack1 = szWrkData
                szWrkData = String.Empty
            End If

            If Tracks = 2 Then
                If szWrkData.Length = 1 Then If szWrkData = "E" Then szWrkData = String.Empty
                szTrack2 = szWrkData
                szWrkData = String.Empty
            End If

            If Tracks = 3 Then
                If szWrkData.Length = 1 Then If szWrkData = "E" Then szWrkData = String.Empty
                szTrack3 = szWrkData
                szWrkData = String.Empty
            End If
        End If

        If Tracks < 1 Then
            Dim szKeyData As String = CStr(ChArray)
            If szKeyData.Length > 0 Then
                DoRaiseEvent(ReaderTypes.eScanner, szKeyData, String.Empty, String.Empty, bFromSerial)
            End If
            ClearTracks()
        Else
            DoRaiseEvent(ReaderTypes.eMagCard, szTrack1, szTrack2, szTrack3, bFromSerial)
            ClearTracks()
        End If

        DecodeToshiba = bOK
    End Function

    ''' <summary>
    ''' Decodes the alternate layout. While armed, as at the start, "%", "?" or "^" opens track 1, 2
    ''' or 3, and ";" or LF stores the open track and re-arms. E.g. "%B12;?34;" gives track 1 "B12"
    ''' and track 2 "34". A sentinel character that arrives while a track is open is kept as data. A
    ''' track left open at the end is stored; if no track was opened, the chunk is raised as scanner
    ''' data.
    ''' </summary>
    Private Sub DecodeVCT(ByVal ChArray() As Char, ByVal lStreamLen As Long, ByVal szCurrentStream As String, ByVal bFromSerial As Boolean)

        Dim szWrkData As String = String.Empty
        Dim Tracks As Integer = 0

        Dim szTrack1 As String = String.Empty
        Dim szTrack2 As String = String.Empty
        Dim szTrack3 As String = String.Empty

        Dim TmpCh As Char
        Dim lStreamPtr As Integer

        Dim bWantStx As Boolean = True
        Dim bIsCtl As Boolean = False

        cLog.Log(m_szAppPath, cLog.eLogType.eKeyboardInput, "In DecodeVCT CurrentStream Len: " & szCurrentStream.Length)

        For lStreamPtr = 1 To szCurrentStream.Length
            TmpCh = CChar(Mid(szCurrentStream, lStreamPtr, 1))

            bIsCtl = False

            Select Case TmpCh

                Case "%"c
                    If bWantStx Then
                        Tracks = 1
                        szWrkData = String.Empty
                        bIsCtl = True
                        bWantStx = False
                    End If

                Case "?"c
                    If bWantStx Then
                        Tracks = 2
                        szWrkData = String.Empty
                        bIsCtl = True
                        bWantStx = False
                    End If

                Case "^"c
                    If bWantStx Then
                        Tracks = 3
                        szWrkData = String.Empty
                        bIsCtl = True
                        bWantStx = False
                    End If

                Case ";"c
                    Select Case Tracks
                        Case 1 : szTrack1 = szWrkData : szWrkData = String.Empty : bIsCtl = True
                        Case 2 : szTrack2 = szWrkData : szWrkData = String.Empty : bIsCtl = True
                        Case 3 : szTrack3 = szWrkData : szWrkData = String.Empty : bIsCtl = True
                    End Select
                    bWantStx = True

                Case Chr(10)
                    Select Case Tracks
                        Case 1 : szTrack1 = szWrkData : szWrkData = String.Empty : bIsCtl = True
                        Case 2 : szTrack2 = szWrkData : szWrkData = String.Empty : bIsCtl = True
                        Case 3 : szTrack3 = szWrkData : szWrkData = String.Empty : bIsCtl = True
                    End Select
                    bWantStx = True

            End Select

            If bIsCtl = False Then
                If Tracks > 0 Then szWrkData &= CStr(TmpCh)
            End If
        Next

        If szWrkData.Length > 0 Then
            If Tracks = 1 Then
                szTrack1 = szWrkData
                szWrkData = String.Empty
            End If
            If Tracks = 2 Then
                szTrack2 = szWrkData
                szWrkData = String.Empty
            End If
            If Tracks = 3 Then
                szTrack3 = szWrkData
                szWrkData = String.Empty
            End If
        End If

        If Tracks < 1 Then
            If szCurrentStream.Length > 0 Then
                DoRaiseEvent(ReaderTypes.eScanner, szCurrentStream, String.Empty, String.Empty, bFromSerial)
            End If
            ClearTracks()
        Else
            DoRaiseEvent(ReaderTypes.eMagCard, szTrack1, szTrack2, szTrack3, bFromSerial)
            ClearTracks()
        End If
    End Sub

    ''' <summary>
    ''' Starts with a deadline KEYINPUTTIMEOUT ms ahead and an empty buffer stamped with the current
    ''' time.
    ''' </summary>
    Public Sub New()
        m_dtDue = Now.AddMilliseconds(KEYINPUTTIMEOUT)
        ClearTracks()
    End Sub

End Class

#End Region
