' Talks to a device driver through Win32 handles: it opens the driver, opens a drawer, reads a
' drawer's state, writes two text lines to a display and reads MSR track data. Open must run
' first. It stores the handle in m_ptr, which every public request method checks before sending a
' DeviceIoControl code built by CTL_CODE, and Close releases it. When Open is asked for overlapped
' mode it also allocates an unmanaged OVERLAPPED block with an event, and only ReadMSR uses it,
' waiting through GetOverLapResult for at most ReadTimeout seconds. ReadMSR passes the raw
' 229-byte buffer to DecodeCardData, which maps each track's bytes through character tables into
' nine strings that ReadMSR regroups per track.
Imports System.Runtime.InteropServices

Public Class cMicrosComms

#Region "Member Variables"
    ''' <summary>
    ''' Set by Open and used only as the first argument of the cLog.Log calls.
    ''' </summary>
    Private m_szAppPath As String = String.Empty

    'Common Port handle
    Private m_ptr As IntPtr = IntPtr.Zero

    ''' <summary>
    ''' Unmanaged OVERLAPPED block handed to the driver for reads. IntPtr.Zero means the port was
    ''' opened without overlapped mode, so ReadMSR then reads synchronously.
    ''' </summary>
    Private m_rxOverlapped As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Managed copy of the OVERLAPPED structure, copied into m_rxOverlapped by Open. It keeps the
    ''' event handle that GetOverLapResult waits on and Close releases.
    ''' </summary>
    Private m_orx As NativeMethods.OVERLAPPED

    'Error Constants.
    Private Const ERROR_OPERATION_ABORTED As Int32 = 995
    ''' <summary>
    ''' Win32 codes: 995 means the request was cancelled, 996 that an overlapped result was polled
    ''' before completion, and 997 that DeviceIoControl queued the request and returned early.
    ''' </summary>
    Private Const ERROR_IO_INCOMPLETE As Int32 = 996
    Private Const ERROR_IO_PENDING As Int32 = 997
#End Region


#Region "LowLevel Comms"

    '-------------------------------------------------------
    'Win32 Api Functions required to make the port work.
    '-------------------------------------------------------
    <System.Runtime.InteropServices.DllImport("kernel32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Auto, SetLastError:=True)> _
    Private Shared Function CreateFile(
           ByVal lpFileName As String, _
           ByVal dwDesiredAccess As Integer, _
           ByVal dwShareMode As Integer, _
           ByVal lpSecurityAttributes As IntPtr, _
           ByVal dwCreationDisposition As Integer, _
           ByVal dwFlagsAndAttributes As Integer, _
           ByVal hTemplateFile As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Overload for requests whose input and output are each one 32-bit integer, as OpenDrawer and
    ''' DrawerStatus use. The integers are passed by reference, so the driver reads and writes them
    ''' in place.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("kernel32.dll", SetLastError:=True)> _
    Private Shared Function DeviceIoControl(ByVal deviceHandle As IntPtr, _
                                            ByVal ioControlCode As Integer, _
                                            ByRef inBuffer As Integer, _
                                            ByVal inBufferSize As Integer, _
                                            <Out()> ByRef outBuffer As Integer, _
                                            ByVal outBufferSize As Integer, _
                                            ByRef bytesReturned As Integer, _
                                            ByVal overlapped As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Overload for byte-array buffers, used for the version query, the MSR read and the display
    ''' write. Nothing with a size of 0 means no input or no output.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("kernel32.dll", SetLastError:=True)> _
    Private Shared Function DeviceIoControl(ByVal hDevice As IntPtr, _
                                            ByVal dwIoControlCode As Integer, _
                                             ByVal lpInBuffer() As Byte, _
                                             ByVal nInBufferSize As Integer, _
                                             ByVal lpOutBuffer() As Byte, _
                                             ByVal nOutBufferSize As Integer, _
                                             ByRef lpBytesReturned As Integer, _
                                            ByVal overlapped As IntPtr) As Boolean
    End Function

    <System.Runtime.InteropServices.DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function CloseHandle(ByVal hObject As IntPtr) As Boolean
    End Function

    '-------------------------------------------------------
    'Overlapped Helper Function to support asynch reads
    '-------------------------------------------------------
    ''' <param name="lpName">if Null, event created is unnamed.</param>
    Private Function CreateEvent(ByVal bManualReset As Boolean, ByVal bInitialState As Boolean, ByVal lpName As String) As IntPtr
        ' The Booleans become 1 or 0 for the native call. A Nothing name gives an unnamed event,
        ' and the zero security pointer gives default security.
        Return NativeMethods.WinCreateEvent(IntPtr.Zero, Convert.ToInt32(bManualReset), Convert.ToInt32(bInitialState), lpName)
    End Function

#End Region

    ''' <summary>
    ''' True while a device handle is held. Close resets m_ptr to zero, so a failed driver check in
    ''' Open also leaves this False.
    ''' </summary>
    Public ReadOnly Property PortOpen() As Boolean
        Get
            If m_ptr <> IntPtr.Zero Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Outcome of Open. m_bError is set with a message when CreateFile throws or the version query
    ''' fails, and stays False otherwise.
    ''' </summary>
    Public Class cOpenResult
        Public m_bError As Boolean
        Public m_szError As String = String.Empty
    End Class

    '----------------------------------------------------------------------------------------------------
    'Open The Drawer driver using CreateFile. This is only open not failure.
    'return true if open succeeds. The return codes from the driver give the status of the printer etc
    '----------------------------------------------------------------------------------------------------
    Public Function Open(ByVal szAppPath As String, bOverLapped As Boolean) As cOpenResult
        m_szAppPath = szAppPath
        Dim R As New cOpenResult
        Dim szDriverVersion As String = String.Empty

        ' Reopening releases the previous handle, overlapped block and event before new ones are
        ' made, so repeated calls do not pile them up.
        If m_ptr <> IntPtr.Zero Then            'Is the port already open.
            Me.Close()                          'Close First
        End If

        'If OverLapped is true, allocate memory for RX.
        If bOverLapped Then
            ' LPTR gives fixed, zero-filled memory sized to the structure. The event is
            ' manual-reset and starts unsignalled so GetOverLapResult can wait on it, and
            ' StructureToPtr copies the zero offsets and the event handle into the block the
            ' driver sees.
            m_rxOverlapped = NativeMethods.LocalAlloc(NativeMethods.LPTR, Marshal.SizeOf(m_orx))
            m_orx.Offset = 0
            m_orx.OffsetHigh = 0
            m_orx.hEvent = CreateEvent(True, False, Nothing)
            Marshal.StructureToPtr(m_orx, m_rxOverlapped, True)
        End If

        'Now Open the port (GENERIC_READ Or GENERIC_WRITE)
        Try
            ' &HC0000000 asks for read and write access, share mode 3 lets others read and write,
            ' disposition 3 opens an existing device only, and 128 is the normal attribute, with
            ' FILE_FLAG_OVERLAPPED added in overlapped mode.
            m_ptr = CreateFile("\\.\PCWSAPI.VXD", &HC0000000, 3, IntPtr.Zero, 3, If(bOverLapped, 128 Or NativeMethods.FILE_FLAG_OVERLAPPED, 128), IntPtr.Zero)
        Catch ex As Exception
            R.m_bError = True
            R.m_szError = ex.Message
        End Try

        If m_ptr <> IntPtr.Zero Then        'Now Check Version. This just checks the Driver Version.
            Dim CodeLength As Integer = 0
            Dim bVersionRequest(7) As Byte              'Request Version 8 Bytes Max.
            ' With Method and Access both 0 the code is 40000<<16 Or function<<2. Here 2101 is
            ' decimal (hex 835), unlike the hex function numbers used elsewhere.
            Dim IOCTLCode As Integer = CTL_CODE(40000, 2101, 0, 0)
            Dim bVersionOK As Boolean = False

            Try
                ' The version query sends no input and asks for up to 8 bytes. A False return and
                ' an exception both count as the driver not being present.
                bVersionOK = DeviceIoControl(m_ptr, IOCTLCode, Nothing, 0, bVersionRequest, 8, CodeLength, Nothing)
            Catch ex As Exception
                bVersionOK = False
            End Try
            If bVersionOK Then
                ' Each byte is written in decimal followed by a dot, then the last dot is removed,
                ' so bytes 1,2,0,0,0,0,0,0 give "1.2.0.0.0.0.0.0".
                For i = 0 To bVersionRequest.Length - 1
                    szDriverVersion &= bVersionRequest(i).ToString & "."
                Next
                szDriverVersion = szDriverVersion.Substring(0, szDriverVersion.Length - 1)
            Else
                ' The last Win32 error is read before Close makes further API calls. Close then
                ' clears the handle so later calls see the device as not open.
                R.m_bError = True
                R.m_szError = "PCWS Driver is not present. Error : " & Marshal.GetLastWin32Error.ToString
                Me.Close()
            End If
        End If


        Return R
    End Function


    ''' <summary>
    ''' Returns LocalFree's result, which is IntPtr.Zero on success, and also IntPtr.Zero if the
    ''' call throws, so the two cases look alike. Close ignores the value.
    ''' </summary>
    Private Function Local_Free(ByVal hMem As IntPtr) As IntPtr
        'This wrap required by V2.0
        Try
            Return NativeMethods.LocalFree(hMem)
        Catch ex As Exception
            Return IntPtr.Zero
        End Try
    End Function

    ''' <summary>
    ''' Order matters: the pending request is cancelled before its OVERLAPPED block is freed,
    ''' because the driver may still write into that block, and the event handle is closed last.
    ''' Each field is zeroed after release, so a second call does nothing more.
    ''' </summary>
    Public Sub Close()
        If m_rxOverlapped <> IntPtr.Zero Then
            Try
                ' Exceptions here are swallowed so that the memory and handles below are still
                ' released.
                NativeMethods.CancelIOEx(m_ptr, m_rxOverlapped)         'cancel any operations on this file handle from this thread only.
            Catch ex As Exception

            End Try
        End If
        If m_rxOverlapped <> IntPtr.Zero Then
            Local_Free(m_rxOverlapped)
            m_rxOverlapped = IntPtr.Zero
        End If
        If m_ptr <> IntPtr.Zero Then
            CloseHandle(m_ptr)
            m_ptr = IntPtr.Zero
        End If
        If m_orx.hEvent <> IntPtr.Zero Then
            CloseHandle(m_orx.hEvent)
            m_orx.hEvent = IntPtr.Zero
        End If
    End Sub

    ''' <summary>
    ''' Outcome of OpenDrawer, which always assigns both fields.
    ''' </summary>
    Public Class OpenDrawerResult
        Public m_bError As Boolean
        Public m_szError As String
    End Class

    '--------------------------------------
    'Open The Drawer.
    'Uses IOCTL_PCWS_OPEN_DRAWER control code.
    '--------------------------------------
    Public Function OpenDrawer(ByVal iDrawerNo As Integer) As OpenDrawerResult
        Dim iDummy As Integer = 0
        ' Drawer-open request code: 40000<<16 Or &H800<<2, which is &H9C402000 as a 32-bit value.
        Dim ControlCode As Integer = CTL_CODE(40000, &H800, 0, 0)

        Dim R As New OpenDrawerResult

        If m_ptr <> IntPtr.Zero Then                                        'Check Is Device Open
            Try
                ' The drawer number goes in as a 4-byte input. iDummy serves as both the unused
                ' 4-byte output and the byte count, and the call blocks because no OVERLAPPED
                ' pointer is given.
                If DeviceIoControl(m_ptr, ControlCode, iDrawerNo, Marshal.SizeOf(iDrawerNo), iDummy, Marshal.SizeOf(iDummy), iDummy, IntPtr.Zero) Then
                    R.m_bError = False
                    R.m_szError = String.Empty
                Else    'Call Complete and return value
                    R.m_bError = True
                    R.m_szError = "Failed To Open Drawer"

                End If
            Catch ex As Exception
                R.m_bError = True
                R.m_szError = ex.Message
            End Try
        Else
            R.m_bError = True
            R.m_szError = "Device Not Open"
        End If

        Return R
    End Function

    '--------------------------------------------------------------------------
    'Get overLapped Result.
    'Portable declaration of the api function NativeMethods.GetOverlappedResult
    'Wrapped to assist VB6 . NET which do not recognise the function.
    '--------------------------------------------------------------------------
    Private Function GetOverlappedResult(ByVal hPort As IntPtr, _
                                        ByVal lpOverlapped As IntPtr, ByRef lpNumberOfBytesTransferred As Int32, _
                                        ByVal bWait As Boolean) As Boolean
        ' With bWait False this returns False at once, with last error 996, while the request is
        ' still running. With bWait True it blocks until the request finishes.
        Return NativeMethods.WinGetOverlappedResult(hPort, lpOverlapped, lpNumberOfBytesTransferred, bWait)
    End Function


    Private Function WaitForSingleObject(ByVal hHandle As IntPtr, ByVal dwMilliseconds As UInt32) As Int32
        ' Waits on the handle for up to dwMilliseconds and returns the native wait result, which
        ' GetOverLapResult ignores.
        Return NativeMethods.WinWaitForSingleObject(hHandle, dwMilliseconds)
    End Function


    '----------------------------------------------------------------------
    'If timeout is indefinite, just call GetOverlappedResult with bWait = true.
    'Otherwise call in a loop as this overcomes problems with GetOverlappedResult.
    '----------------------------------------------------------------------
    Private Function GetOverLapResult(ByVal hEventHandle As IntPtr, _
                                        ByVal hPort As IntPtr, ByVal lpOverlapped As IntPtr, _
                                        ByRef lpNumberOfBytesTransferred As Int32, ByVal iTimeOut As Integer) As Boolean
        Dim val As Boolean
        ' A positive timeout in seconds means the request is polled until the deadline. Zero or a
        ' negative value blocks until the driver finishes, however long that takes.
        If iTimeOut > 0 Then
            Dim dateStarted As DateTime = DateTime.Now.AddSeconds(iTimeOut)
            ' Each pass polls without blocking, then waits on the event for up to one second, so a
            ' 5-second ReadTimeout gives roughly five polls before giving up.
            While DateTime.Compare(DateTime.Now, dateStarted) < 0
                val = GetOverlappedResult(hPort, lpOverlapped, lpNumberOfBytesTransferred, False)
                If hEventHandle <> IntPtr.Zero Then
                    WaitForSingleObject(hEventHandle, 1000)
                End If
                If val Then
                    Exit While
                End If
                ' Error 0 returns True directly and skips the cancel step below. An aborted
                ' request leaves the loop with val False, while 996 or any other code lets the
                ' loop try again until the deadline.
                Dim iError As Integer = Marshal.GetLastWin32Error()
                Dim ErrorOverlapped As String = String.Format("GetOverlappedResult Failed: {0}", iError)
                Select Case iError
                    Case ERROR_OPERATION_ABORTED
                        Exit While
                    Case 0          'ERROR_SUCCESS
                        Return True
                    Case ERROR_IO_INCOMPLETE
                        'do nothing;
                End Select
            End While
        Else
            val = GetOverlappedResult(hPort, lpOverlapped, lpNumberOfBytesTransferred, True)
        End If
        ' On failure the request is cancelled and then waited for with bWait True, so the driver
        ' has stopped using the caller's pinned buffer and the OVERLAPPED block before this
        ' returns.
        If Not val Then
            NativeMethods.CancelIO(hPort)
            ' Waits for the cancelled request to finish before its buffer is released.
            GetOverlappedResult(hPort, lpOverlapped, lpNumberOfBytesTransferred, True)
        End If
        Return val
    End Function

    ''' <summary>
    ''' Read wait in seconds, used by ReadMSR in overlapped mode. Zero or less makes the wait
    ''' unbounded.
    ''' </summary>
    Private m_iReadTimeout As Integer = 5
    Public Property ReadTimeout() As Integer
        Get
            Return m_iReadTimeout
        End Get
        Set(ByVal value As Integer)
            m_iReadTimeout = value
        End Set
    End Property
    ''' <summary>
    ''' Result of ReadMSR: m_arrBytes holds the raw buffer and m_arrData the nine decoded entries.
    ''' The track arrays have four slots, with index 0 left unused and 1 to 3 holding each track's
    ''' header byte, text and length.
    ''' </summary>
    Public Class cReadMSRResult
        Public m_bOK As Boolean
        Public m_szError As String
        Public m_arrBytes() As Byte
        Public m_arrData() As String
        Public m_arrTrackData(3) As String
        Public m_arrTrackLen(3) As Integer
        Public m_arrTrackLRC(3) As Integer

        Public Sub New()
            m_szError = String.Empty
        End Sub
    End Class
    Public Function ReadMSR() As cReadMSRResult
        Dim R As New cReadMSRResult

        ' Tracks the decode leaves blank start as empty strings, so the Length checks below never
        ' meet Nothing.
        For i = 0 To R.m_arrTrackData.Length - 1
            R.m_arrTrackData(i) = String.Empty
        Next


        If m_ptr <> IntPtr.Zero Then
            Dim iDummy As Integer = 0
            ' 229 bytes (indices 0 to 228), the span DecodeCardData reads: header bytes at 2, 81
            ' and 121, track 1 at 3-80, track 2 at 82-120 and track 3 at 122-228.
            Dim Buffer(228) As Byte

            'Set Escape Character Used for Sectional Reads

            Buffer(2) = 52
            ' The seeded bytes sit at the three header offsets that DecodeCardData later inspects;
            ' a value of 255 at one of them makes it skip that track.
            Buffer(81) = 115
            Buffer(121) = 163


            'Call overlapped DeviceIoControl
            Dim ControlCode As Integer = CTL_CODE(40000, &H832, 0, 0)
            ' An overlapped read fills Buffer after DeviceIoControl returns, so it stays pinned
            ' until the read has completed or been cancelled.
            Dim hBuffer As GCHandle = GCHandle.Alloc(Buffer, GCHandleType.Pinned)

            Dim bRetOK As Boolean = False
            Try
                ' In overlapped mode a False return with last error 997 means the read was queued
                ' and Buffer will be filled later. Without an OVERLAPPED block the call blocks and
                ' its return is final.
                bRetOK = DeviceIoControl(m_ptr, ControlCode, Nothing, 0, Buffer, Buffer.Length, iDummy, m_rxOverlapped)
            Catch ex As Exception
                R.m_bOK = False
                R.m_szError = ex.Message
            End Try

            If m_rxOverlapped <> IntPtr.Zero Then
                If Not bRetOK Then
                    If Marshal.GetLastWin32Error() = ERROR_IO_PENDING Then
                        If Not GetOverLapResult(m_orx.hEvent, m_ptr, m_rxOverlapped, iDummy, Me.ReadTimeout) Then
                            bRetOK = False
                        Else
                            bRetOK = True
                        End If
                    Else
                        Dim ErrorOverlapped As String = String.Format("DeviceIoControl Failed: {0}", Marshal.GetLastWin32Error())
                        bRetOK = False
                    End If
                Else
                    bRetOK = True
                End If
            End If
            ' Both overlapped paths reach here only after the request finished, was cancelled and
            ' waited out, or was never queued, so the pin is released only after the driver is
            ' done with the array.
            hBuffer.Free()

            If bRetOK Then
                R.m_arrBytes = Buffer
                R.m_arrData = DecodeCardData(R.m_arrBytes)

                If Not (R.m_arrData Is Nothing) Then
                    'Over To Eposes For Format. Array Counter 9 bypassed.
                    Dim szData As String
                    ' The nine entries come in threes per track (header byte, text, length), so
                    ' entries 0-2 fill slot 1, 3-5 fill slot 2 and 6-8 fill slot 3. Entries that
                    ' are empty after trimming leave the defaults of empty text and 0.
                    For iCount As Int16 = 0 To R.m_arrData.Length - 1
                        szData = R.m_arrData(iCount)
                        If Not (szData Is Nothing) Then
                            szData = Trim$(szData)
                            If szData.Length > 0 Then
                                Select Case iCount
                                    Case 9      'Need To Skip 9 As Eposes Array starts at 1 not zero.
                                    Case 0
                                        R.m_arrTrackLRC(1) = cUtilities.StringToInt(szData)
                                    Case 1
                                        R.m_arrTrackData(1) = szData
                                    Case 2
                                        R.m_arrTrackLen(1) = cUtilities.StringToInt(szData)
                                    Case 3
                                        R.m_arrTrackLRC(2) = cUtilities.StringToInt(szData)
                                    Case 4
                                        R.m_arrTrackData(2) = szData
                                    Case 5
                                        R.m_arrTrackLen(2) = cUtilities.StringToInt(szData)
                                    Case 6
                                        R.m_arrTrackLRC(3) = cUtilities.StringToInt(szData)
                                    Case 7
                                        R.m_arrTrackData(3) = szData
                                    Case 8
                                        R.m_arrTrackLen(3) = cUtilities.StringToInt(szData)
                                End Select
                            End If
                        End If
                    Next
                    ' m_bOK becomes True only if at least one track reports a length above zero.
                    R.m_bOK = False
                    For i = 0 To R.m_arrTrackLen.Length - 1
                        If R.m_arrTrackLen(i) > 0 Then
                            'Track Data Length May Include Extra Unrequired Chars (Eposes Issue)
                            If R.m_arrTrackData(i).Length > R.m_arrTrackLen(i) Then
                                R.m_arrTrackData(i) = Mid$(R.m_arrTrackData(i), 1, R.m_arrTrackLen(i))
                            End If

                            cLog.Log(m_szAppPath, cLog.eLogType.eMicros, "MSR Data Track: " & i & " Length: " & R.m_arrTrackData(i).Length)
                            R.m_bOK = True
                        End If
                    Next

                    If R.m_bOK Then
                        ' Runs only when at least one track was found.
                        cUtilities.FormatTrackData(R.m_arrTrackData(1), R.m_arrTrackData(2), R.m_arrTrackData(3))
                    End If
                End If

            Else
                R.m_bOK = False
                ' Keeps the exception text from the DeviceIoControl call when there was one.
                If R.m_szError.Length = 0 Then
                    R.m_szError = "Failed To Read MSR"
                End If

            End If

        Else
            R.m_bOK = False
            R.m_szError = "Port Not Open"
        End If

        Return R

    End Function
    '
    '
    Public Function DecodeCardData(ByRef bData() As Byte) As String()
        ' DataLen is fixed at 1, so the track 3 branches below always run and entries 6 and 8 are
        ' always filled.
        Dim DataLen As Integer = 1
        Dim SectorArray(8) As String
        ' Character tables indexed by raw byte value. Tracks 1 and 3 use the 64-character set
        ' starting at space, so byte 16 maps to '0' and byte 31 to '?'. Track 2 uses the
        ' 48-character set starting at '0', so byte 11 maps to ';' and byte 15 to '?'.
        Dim allowed1 As String = " !" & Chr(&H22) & "#$%&'()*+,-./0123456789:;<=>?@ABCDEFGHIJKLMNOPQRSTUVWXYZ[\]^_"
        Dim allowed2 As String = "0123456789:;<=>?@ABCDEFGHIJKLMNOPQRSTUVWXYZ[\]^_"
        Dim allowed3 As String = " !" & Chr(&H22) & "#$%&'()*+,-./0123456789:;<=>?@ABCDEFGHIJKLMNOPQRSTUVWXYZ[\]^_"
        Dim LegalCharArray1 As Char() = allowed1.ToCharArray
        Dim LegalCharArray2 As Char() = allowed2.ToCharArray
        Dim LegalCharArray3 As Char() = allowed3.ToCharArray
        Dim Track1Array(77) As Char
        Dim Track2Array(38) As Char
        Dim Track3Array(106) As Char
        Dim BuffArray1(77) As Char
        Dim BuffArray2(38) As Char
        Dim BuffArray3(106) As Char
        Dim TempArray1(77) As Byte
        Dim TempArray2(38) As Byte
        Dim TempArray3(106) As Byte
        Dim ErrorCount1 As Integer = 0
        Dim ErrorCount2 As Integer = 0
        Dim ErrorCount3 As Integer = 0

        ' Track 1 takes bytes 3-80, track 2 bytes 82-120 (82 = 2+1+78+1) and track 3 bytes
        ' 122-228, skipping the header byte in front of each.
        For idx As Integer = 0 To 77
            Track1Array(idx) = Chr(bData(2 + idx + 1))
        Next
        For idx As Integer = 0 To 38
            Track2Array(idx) = Chr(bData(2 + idx + 1 + 78 + 1))
        Next
        For idx As Integer = 0 To 106
            Track3Array(idx) = Chr(bData(2 + idx + 1 + 78 + 1 + 39 + 1))
        Next

        Dim bEnd1 As Boolean = False
        Dim bEnd2 As Boolean = False
        Dim bEnd3 As Boolean = False

        For idx As Integer = 0 To 77
            TempArray1(idx) = Asc(Track1Array(idx))
        Next
        For idx As Integer = 0 To 38
            TempArray2(idx) = Asc(Track2Array(idx))
        Next
        For idx As Integer = 0 To 106
            TempArray3(idx) = Asc(Track3Array(idx))
        Next

        Dim temp, temp1, temp2 As String
        Dim i, j, k As Integer

        ' A header byte of 255 skips the track. Its characters then stay Chr(0) and its length
        ' stays 0, so ReadMSR does not count it.
        If bData(2) <> 255 Then
            For idx As Integer = 0 To 77
                ' Decoding stops at the first raw byte at or above 'F' (70), and positions not
                ' reached stay Chr(0).
                If Track1Array(idx) >= "F"c Then Exit For
                ' Each byte that maps to '?' marks the end and sets the length to its position
                ' plus one, so a later '?' moves the length further. Once the end is marked, every
                ' position that is not '?' becomes a space.
                If LegalCharArray1(Asc(Track1Array(idx))) = "?"c Then
                    BuffArray1(idx) = LegalCharArray1(Asc(Track1Array(idx)))
                    bEnd1 = True
                    ErrorCount1 = idx + 1
                End If
                If Not bEnd1 Then
                    BuffArray1(idx) = LegalCharArray1(Asc(Track1Array(idx)))
                ElseIf BuffArray1(idx) <> "?"c Then
                    BuffArray1(idx) = " "c
                End If
            Next
        End If
        If bData(81) <> 255 Then
            For idx As Integer = 0 To 38
                ' Track 2 stops at the first byte at or above '1' (49). For example, bytes
                ' 11,3,4,15,0 give ";34?" followed by a space, with length 4.
                If Track2Array(idx) >= "1"c Then Exit For
                If LegalCharArray2(Asc(Track2Array(idx))) = "?"c Then
                    BuffArray2(idx) = LegalCharArray2(Asc(Track2Array(idx)))
                    bEnd2 = True
                    ErrorCount2 = idx + 1
                End If
                If Not bEnd2 Then
                    BuffArray2(idx) = LegalCharArray2(Asc(Track2Array(idx)))
                ElseIf BuffArray2(idx) <> "?"c Then
                    BuffArray2(idx) = " "c
                End If
            Next
        End If
        If bData(121) <> 255 Then
            For idx As Integer = 0 To 106
                ' Same rules as track 1, over 107 positions.
                If Track3Array(idx) >= "F"c Then Exit For
                If LegalCharArray3(Asc(Track3Array(idx))) = "?"c Then
                    BuffArray3(idx) = LegalCharArray3(Asc(Track3Array(idx)))
                    bEnd3 = True
                    ErrorCount3 = idx + 1
                End If
                If Not bEnd3 Then
                    BuffArray3(idx) = LegalCharArray3(Asc(Track3Array(idx)))
                ElseIf BuffArray3(idx) <> "?"c Then
                    BuffArray3(idx) = " "c
                End If
            Next
        End If
        temp = ""
        temp1 = ""
        temp2 = ""
        ' All positions are joined, so the texts are always 78, 39 and 107 characters long,
        ' including spaces and Chr(0) fill. ReadMSR trims each one and cuts it to the length.
        For i = 0 To 77
            temp = temp + CStr(BuffArray1(i))
        Next i
        For j = 0 To 38
            temp1 = temp1 + CStr(BuffArray2(j))
        Next j
        If DataLen = 1 Then
            For k = 0 To 106
                temp2 = temp2 + CStr(BuffArray3(k))
            Next k
        End If
        'Make Array To Match Eposes Format 9 entries.
        SectorArray(0) = bData(2).ToString
        SectorArray(1) = temp                 'Track1 Data
        SectorArray(2) = ErrorCount1.ToString

        SectorArray(3) = bData(81).ToString
        SectorArray(4) = temp1                 'Track2 Data
        SectorArray(5) = ErrorCount2.ToString           ' sectorlength
        If DataLen = 1 Then
            SectorArray(6) = bData(121).ToString
            SectorArray(8) = ErrorCount3.ToString       ' sectorlength
        Else

            SectorArray(6) = ""
            SectorArray(8) = ""
        End If
        SectorArray(7) = temp2                 'Track3 Data
        Return SectorArray
    End Function


#Region "Drawer Status"
    ''' <summary>
    ''' eError is 0, so an unset value reads as an error.
    ''' </summary>
    Public Enum DrawerStatusResult
        eError = 0
        eOpen
        eClosed
    End Enum

    ''' <summary>
    ''' Only a successful call reporting 0 or 1 gives eClosed or eOpen. Any other value, a failed or
    ''' throwing call, or a closed port gives eError.
    ''' </summary>
    Public Function DrawerStatus(ByVal iDrawerNo As Integer) As DrawerStatusResult
        Dim iDrawerStatus As Integer = 0            'Will contain drawer status.
        Dim bRetOK As Boolean
        Dim ControlCode As Integer = CTL_CODE(40000, &H801, 0, 0)

        If m_ptr <> IntPtr.Zero Then                '1. drawer number is passed in
            cLog.Log(m_szAppPath, cLog.eLogType.eMicros, "DrawerStatus Start Drawer: " & iDrawerNo)
            Try
                ' The driver writes the state in place into iDrawerStatus, and a literal 0 is
                ' passed for the byte count.
                bRetOK = DeviceIoControl(m_ptr, ControlCode, iDrawerNo, Marshal.SizeOf(iDrawerNo), iDrawerStatus, Marshal.SizeOf(iDrawerStatus), 0, IntPtr.Zero)
            Catch ex As Exception
                bRetOK = False
                ' -1 only marks the failure in the log line below.
                iDrawerStatus = -1
                cLog.Log(m_szAppPath, cLog.eLogType.eMicros, "DrawerStatus Ex: " & ex.Message)
            End Try

            cLog.Log(m_szAppPath, cLog.eLogType.eMicros, "Return From DrawerStatus: " & iDrawerStatus & " Flag: " & bRetOK)

            If bRetOK Then                          'Return 0 = Drawer Closed. 1 Drawer Open.
                Select Case iDrawerStatus
                    Case 0
                        Return DrawerStatusResult.eClosed
                    Case 1
                        Return DrawerStatusResult.eOpen
                End Select
            End If
            Return DrawerStatusResult.eError
        End If
        Return DrawerStatusResult.eError
    End Function


#End Region
    '-------------------------------------------------------
    'My Own Translation For IOCTL commands
    '-------------------------------------------------------
    Private Shared Function CTL_CODE(ByVal DeviceType As Integer, ByVal FunctionCode As Integer, ByVal Method As Integer, ByVal Access As Integer) As Integer
        ' In VB, shifts bind tighter than Or, so this is DeviceType<<16 Or Access<<14 Or
        ' FunctionCode<<2 Or Method. 40000<<16 sets the sign bit, so every code here is negative
        ' as an Int32; for example, &H801 gives &H9C402004.
        Return DeviceType << 16 Or Access << 14 Or FunctionCode << 2 Or Method
    End Function


#Region "Send To Display"
    Public Class cSendToDisplayResult
        Public m_bError As Boolean
        Public m_szError As String = String.Empty
    End Class
    Public Function SendToDisplay(ByVal szLine1 As String, ByVal szLine2 As String, ByVal iLength As Integer) As cSendToDisplayResult
        Dim R As New cSendToDisplayResult

        If m_ptr <> IntPtr.Zero Then               'Check Is Device Open
            If szLine1.Length > iLength Then
                szLine1 = Mid$(szLine1, 1, iLength)
            End If
            If szLine2.Length > iLength Then
                szLine2 = Mid$(szLine2, 1, iLength)
            End If
            Dim szBuff As String = szLine1.PadRight(iLength, Chr(32)) & szLine2.PadRight(iLength, Chr(32))
            Dim bChar As Char() = szBuff.ToCharArray
            Dim bByte(szBuff.Length - 1) As Byte
            For i = 0 To bByte.Length - 1
                If i < bChar.Length Then
                    ' Asc converts each character through the current ANSI code page, one byte per
                    ' character.
                    bByte(i) = Asc(bChar(i))
                End If
            Next

            ' &H805<<2 is &H2014, so the code is &H9C402014.
            Dim ControlCode As Integer = CTL_CODE(40000, &H805, 0, 0)

            Try
                ' Input only, with no output buffer, and the call blocks until the driver returns.
                If DeviceIoControl(m_ptr, ControlCode, bByte, bByte.Length, Nothing, 0, 0, Nothing) Then
                    R.m_bError = False
                    R.m_szError = String.Empty
                Else    'Call Complete and return value
                    R.m_bError = True
                    R.m_szError = "Failed To Send To Display"
                End If
            Catch ex As Exception
                R.m_bError = True
                R.m_szError = ex.Message
            End Try
        Else
            R.m_bError = True
            R.m_szError = "Device Not Open"
        End If

        Return R
    End Function
#End Region

    ''' <summary>
    ''' Flag values matching System.Globalization.NumberStyles. The composites are Ors of the single
    ''' flags, for example Integer 7 = 1 Or 2 Or 4, and Number 111 = Integer Or 8 Or 32 Or 64.
    ''' </summary>
    Public Enum NumberStyles
        None = 0
        AllowLeadingWhite = 1
        AllowTrailingWhite = 2
        AllowLeadingSign = 4
        [Integer] = 7
        AllowTrailingSign = 8
        AllowParentheses = 16
        AllowDecimalPoint = 32
        AllowThousands = 64
        Number = 111
        AllowExponent = 128
        Float = 167
        AllowCurrencySymbol = 256
        Currency = 383
        Any = 511
        AllowHexSpecifier = 512
        HexNumber = 515
    End Enum

End Class
