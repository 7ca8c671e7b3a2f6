' Wraps a Windows device handle for a parallel or similar port. OpenPort opens the named device
' with CreateFile and wraps the handle in a SafeFileHandle and a FileStream, which the Read, Write
' and Flush methods use. ClosePort tears all three down and resets the handle to the -1 sentinel
' that IsOpen and the native calls test. Control requests go through DeviceIoControl, which adapts
' the argument, runs NativeDeviceIoControl under a lock on the instance and turns the raw output
' into one value. CTSHolding and DsrHolding decode a one-byte port status from GetPortStatus into
' flags; until OpenPort succeeds the stream methods return False or 0.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles

Public Class cLPT

    Public Const FILE_ATTRIBUTE_NORMAL As Short = &H80S

    Public Const INVALID_HANDLE_VALUE As Short = -1

    Public Const GENERIC_READ As Long = &H80000000
    Public Const GENERIC_WRITE As Integer = &H40000000

    Public Const CREATE_NEW As Integer = 1
    Public Const CREATE_ALWAYS As Integer = 2
    Public Const OPEN_EXISTING As Integer = 3

    Public Const FILE_SHARE_READ As Integer = 1
    Public Const FILE_SHARE_WRITE As Integer = 2
    Public Const OPEN_ALWAYS As Integer = 4
    Public Const FILE_FLAG_SEQUENTIAL_SCAN As Integer = &H8000000

    '' data structures for calling into unmanaged code
    <StructLayout(LayoutKind.Sequential)> _
    Protected Structure TMUSB_TIMEOUT
        ''' <summary>
        ''' Sequential layout makes Marshal.SizeOf and StructureToPtr see four consecutive 32-bit
        ''' integers in this declared order, 16 bytes in all. NativeDeviceIoControl fills and reads
        ''' them in the same order as the four-element Integer arrays it exchanges with callers.
        ''' </summary>
        Public ReadTimeoutMultiplier As Integer     ''ms
        Public ReadTimeoutConstant As Integer
        Public WriteTimeoutMultiplier As Integer    ''ms
        Public WriteTimeoutConstant As Integer
    End Structure

    ''' <summary>
    ''' One flag per bit of the status byte decoded by GetPortStatus; a zero-initialised value, as
    ''' returned when no status is read, has every flag False.
    ''' </summary>
    Private Structure PORT_STATUS
        Dim PARALLEL_INIT As Boolean
        Dim PARALLEL_AUTOFEED As Boolean
        Dim PARALLEL_PAPER_EMPTY As Boolean
        Dim PARALLEL_OFF_LINE As Boolean    'paper out
        Dim PARALLEL_POWER_OFF As Boolean   'error
        Dim PARALLEL_NOT_CONNECTED As Boolean
        Dim PARALLEL_BUSY As Boolean
        Dim PARALLEL_SELECTED As Boolean
    End Structure

    ''' <summary>
    ''' -1 marks that no handle is open; IsOpen, GetPortStatus, NativeReadFile and ClosePort all
    ''' test against it, and ClosePort restores it.
    ''' </summary>
    Private m_CurrentHandle As IntPtr = CType(-1, IntPtr)
    ''' <summary>
    ''' Sent by InitializeTimeout as the read and write timeout constants; the multipliers it sends
    ''' are 0.
    ''' </summary>
    Private m_iInputTimeout As Integer = 300
    Private m_iOutputTimeout As Integer = 300

    ''' <summary>
    ''' Cleared by PortReadImpl when a native read fails; no code in this class sets it back to
    ''' True.
    ''' </summary>
    Private m_bPortConnect As Boolean = False
    Private m_iFlowControl As Integer = 1

    Private m_iOfflineRetryIntervalTime As Integer = 200
    Private m_iOfflineCount As Integer = 2

    ''' <summary>
    ''' Packs an I/O control code: device type from bit 16 up, access in bits 14-15, function number
    ''' from bit 2 and transfer method in bits 0-1. Multiplication stands in for shifting, so each
    ''' input must fit its bit range or the fields overlap.
    ''' </summary>
    Private Function CTL_CODE(ByVal lngDevFileSys As Long, ByVal lngFunction As Long, ByVal lngMethod As Long, ByVal lngAccess As Long) As Long
        CTL_CODE = (lngDevFileSys * 65536 Or lngAccess * 16384 Or lngFunction * 4) Or lngMethod
    End Function

    ''' <summary>
    ''' True only when none of power-off, busy, not-connected, off-line or paper-empty is set. The
    ''' status is queried only when the port name contains "LPT" (IndexOf is case-sensitive); for
    ''' any other name, or before a port is opened, every flag stays False and the result is True.
    ''' </summary>
    Public ReadOnly Property CTSHolding() As Boolean
        Get
            Dim bStat As Boolean

            Dim varPortStatus As PORT_STATUS
            If m_szPortName.IndexOf("LPT") <> -1 Then
                varPortStatus = GetPortStatus()
            End If
            If varPortStatus.PARALLEL_POWER_OFF = True Then
                bStat = False
            ElseIf varPortStatus.PARALLEL_BUSY = True Then
                bStat = False
            ElseIf varPortStatus.PARALLEL_NOT_CONNECTED = True Then
                bStat = False
            ElseIf varPortStatus.PARALLEL_OFF_LINE = True Then
                bStat = False
            ElseIf varPortStatus.PARALLEL_PAPER_EMPTY = True Then
                bStat = False
            Else
                bStat = True
            End If
            Return bStat
        End Get
    End Property

    ''' <summary>
    ''' Applies exactly the same test as CTSHolding, on a fresh status read.
    ''' </summary>
    Public ReadOnly Property DsrHolding() As Boolean
        Get
            Dim bStat As Boolean
            Dim varPortStatus As PORT_STATUS
            If m_szPortName.IndexOf("LPT") <> -1 Then
                varPortStatus = GetPortStatus()
            End If
            If varPortStatus.PARALLEL_POWER_OFF = True Then
                bStat = False
            ElseIf varPortStatus.PARALLEL_BUSY = True Then
                bStat = False
            ElseIf varPortStatus.PARALLEL_NOT_CONNECTED = True Then
                bStat = False
            ElseIf varPortStatus.PARALLEL_OFF_LINE = True Then
                bStat = False
            ElseIf varPortStatus.PARALLEL_PAPER_EMPTY = True Then
                bStat = False
            Else
                bStat = True
            End If
            Return bStat
        End Get
    End Property

    ''' <summary>
    ''' Sends a control request with no input and a one-byte output buffer, reads the returned byte,
    ''' turns it into an eight-digit binary string and sets one flag per '1' digit. NoError becomes
    ''' True once any step fails; later steps are then skipped and bytStatus stays Chr(0), so every
    ''' flag comes back False.
    ''' </summary>
    Private Function GetPortStatus() As PORT_STATUS
        Dim varPortStatus As PORT_STATUS

        Dim lngPrinterOutput As Long = &H16
        Dim lngWriteOutput As Long = 0
        Dim lngMethod As Long = 0

        Dim lngMem As Integer = 1
        Dim lngVirtualMem As IntPtr = IntPtr.Zero
        Dim lngBufferSize As Long
        Dim bytStatus As Char
        Dim lngReturnedByte As Integer
        Dim lngDeviceType As Integer = 34  'Network manager device type
        Dim lngFunction As Integer = 4  'Get port status
        Dim lngMethodBFCC As Integer = 3  ' Buffer both directions method
        Dim lngTransData As Integer = CTL_CODE(lngDeviceType, lngFunction, lngMethodBFCC, lngMethod)
        Dim NoError As Boolean = False

        ' A closed port (handle -1) skips every native step.
        If m_CurrentHandle = CType(-1, IntPtr) Then
            NoError = True
        End If

        If NoError = False Then
            Try
                lngVirtualMem = Marshal.AllocHGlobal(lngMem)
            Catch ex As Exception
                NoError = True
                lngVirtualMem = IntPtr.Zero
            End Try
        End If

        ' CTL_CODE(&H16, 1, 0, 0) gives &H16*65536 Or 1*4 = &H160004 (1441796); the input buffer
        ' is null and the output is the single allocated byte.
        lngBufferSize = CTL_CODE(lngPrinterOutput, 1, lngWriteOutput, lngMethod)
        If NoError = False Then
            Try
                If Not NativeMethods.DeviceIoControl(m_CurrentHandle, CInt(lngBufferSize), IntPtr.Zero, 0, lngVirtualMem, lngMem, lngReturnedByte, CType(0, System.IntPtr)) Then
                    NoError = True
                    Marshal.FreeHGlobal(lngVirtualMem)
                    lngVirtualMem = IntPtr.Zero
                End If
            Catch ex As Exception
                NoError = True
            End Try
        End If

        If NoError = False Then
            Try
                bytStatus = CType(Marshal.PtrToStructure(lngVirtualMem, GetType(Char)), Char)
            Catch ex As Exception
                NoError = True
            End Try
        End If

        If NoError = False Then
            If Not lngVirtualMem = IntPtr.Zero Then
                Try
                    Marshal.FreeHGlobal(lngVirtualMem)
                    lngVirtualMem = IntPtr.Zero
                Catch ex As Exception
                    NoError = True
                End Try
            End If
        End If

        ' Asc gives the character code; for Chr(0) IntToBin returns "0", which the padding below
        ' turns into eight zeros.
        Dim asciititle As Integer = Asc(bytStatus)
        Dim binarytitle As String = IntToBin(asciititle)

        If NoError = False Then
            Try
                Marshal.FreeCoTaskMem(lngVirtualMem)
            Catch ex As Exception
                NoError = True
            End Try
        End If

        ' IntToBin drops leading zeros, so the string is left-padded to eight digits to keep each
        ' position tied to the same bit.
        If binarytitle.Length < 8 Then
            binarytitle = binarytitle.PadLeft(8, "0"c)
        End If

        ' Digits run from the most significant bit, so x = 0 is bit 7 and x = 7 is bit 0. For
        ' status 16, IntToBin gives "10000", padded to "00010000"; the only '1' is at x = 3, which
        ' sets PARALLEL_POWER_OFF.
        Dim x As Integer = 0
        For Each c As Char In binarytitle
            If CType(c, String) = "1" Then
                Select Case x
                    Case 7
                        varPortStatus.PARALLEL_INIT = True
                    Case 6
                        varPortStatus.PARALLEL_AUTOFEED = True
                    Case 5
                        varPortStatus.PARALLEL_PAPER_EMPTY = True
                    Case 4
                        varPortStatus.PARALLEL_OFF_LINE = True
                    Case 3
                        varPortStatus.PARALLEL_POWER_OFF = True
                    Case 2
                        varPortStatus.PARALLEL_NOT_CONNECTED = True
                    Case 1
                        varPortStatus.PARALLEL_BUSY = True
                    Case 0
                        varPortStatus.PARALLEL_SELECTED = True
                End Select
            End If
            x += 1
        Next c

        Return varPortStatus
    End Function

    ''' <summary>
    ''' Builds the digits by repeated division by 2, prepending each remainder, so the most
    ''' significant digit comes first and there are no leading zeros. For 5 the remainders 1, 0, 1
    ''' give "1", "01", "101". The body runs once before the test, so 0 yields "0" rather than an
    ''' empty string.
    ''' </summary>
    Public Function IntToBin(ByVal IntegerNumber As Long) As String
        Dim remainder As Long = IntegerNumber
        Dim ret As String = String.Empty
        Do
            ret = CType(remainder Mod 2, String) + ret
            remainder \= 2
        Loop While Not remainder = 0
        IntToBin = ret
    End Function

    ''' <summary>
    ''' Reports only whether a native handle is held; it does not look at the FileStream.
    ''' </summary>
    Public ReadOnly Property IsOpen() As Boolean
        Get
            If Not m_CurrentHandle = CType(-1, IntPtr) Then
                IsOpen = True
            Else
                IsOpen = False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Once OpenPort wraps it with ownsHandle True, m_CurrentSafeHandle owns m_CurrentHandle, and
    ''' m_objFileStream is built on it; the stream's presence is what OpenPort treats as success.
    ''' </summary>
    Dim m_CurrentSafeHandle As SafeFileHandle = Nothing
    Dim m_objFileStream As System.IO.FileStream = Nothing
    Dim m_collValidDevices As New ArrayList

    ''' <summary>
    ''' Reads into arrbytes from iOffset and returns the FileStream's byte count, or 0 when no
    ''' stream is open or the read throws, so 0 does not separate an error from no data.
    ''' </summary>
    Public Function Read(ByRef arrbytes() As Byte, ByVal iOffset As Integer, ByVal iCount As Integer) As Integer
        Dim iReadLen As Integer = 0
        If Not m_objFileStream Is Nothing Then
            Try
                iReadLen = m_objFileStream.Read(arrbytes, iOffset, iCount)
            Catch ex As Exception

            End Try

        End If
        Return iReadLen
    End Function

    Private m_szPortName As String = String.Empty
    ''' <summary>
    ''' Set only by a successful OpenPort and reset to empty by ClosePort; Nothing is mapped to
    ''' empty so callers always get a string.
    ''' </summary>
    ReadOnly Property PortName() As String
        Get
            If m_szPortName Is Nothing Then m_szPortName = String.Empty
            Return m_szPortName
        End Get
    End Property

    ''' <summary>
    ''' Marshals one control request by code. Codes that return data get an unmanaged output buffer
    ''' sized for a 16-bit value, a TMUSB_TIMEOUT or a 32-bit value; codes that send data take
    ''' objOut as an Integer array, check its length and copy it into an input buffer. Unknown
    ''' codes, or a wrong type or length, return -1 before anything is allocated or sent. On success
    ''' 0 is returned and the output goes into aobjIn(0); on failure -1 is returned and aobjIn is
    ''' untouched.
    ''' </summary>
    Private Function NativeDeviceIoControl(ByVal iCommand As Integer, ByVal objOut As Object, ByVal aobjIn() As Object) As Integer
        Dim pInBuffer As IntPtr = IntPtr.Zero
        Dim pOutBuffer As IntPtr = IntPtr.Zero
        ' iOutBufferSize holds the size of pInBuffer and iInBufferSize that of pOutBuffer; the
        ' native call below passes each with its buffer.
        Dim iOutBufferSize As Integer = 0
        Dim iInBufferSize As Integer = 0
        Dim iReturnedByte As Integer = 0
        Dim iErrorCode As Integer = -1
        Dim aiData() As Integer = Nothing
        Dim iData As Integer = 0
        Dim sInt16 As Int16 = 0
        Dim timeout As TMUSB_TIMEOUT = Nothing
        ' check for invalid parameters
        '
        Select Case iCommand
            ' These three codes return a single 16-bit value.
            Case 2236492, 2236608, 2236612
                iInBufferSize = Marshal.SizeOf(sInt16)
                pOutBuffer = Marshal.AllocHGlobal(iInBufferSize)
            ' Sends one value as 16 bits; GetIoParameterObject wraps the caller's Integer into the
            ' one-element array checked here.
            Case 2236616
                If Not TypeOf objOut Is Integer() Then
                    Return -1
                End If
                aiData = CType(objOut, Integer())
                If aiData.Length <> 1 Then
                    Return -1
                End If
                sInt16 = CType(aiData(0), UInt16)
                iOutBufferSize = Marshal.SizeOf(sInt16)
                pInBuffer = Marshal.AllocHGlobal(iOutBufferSize)
                Marshal.WriteInt16(pInBuffer, sInt16)
            ' Sends four values, in the order read multiplier, read constant, write multiplier,
            ' write constant, as one TMUSB_TIMEOUT.
            Case 2236432
                If Not TypeOf objOut Is Integer() Then
                    Return -1
                End If
                aiData = CType(objOut, Integer())
                If aiData.Length <> 4 Then
                    Return -1
                End If
                timeout.ReadTimeoutMultiplier = CType(aiData(0), Integer)
                timeout.ReadTimeoutConstant = CType(aiData(1), Integer)
                timeout.WriteTimeoutMultiplier = CType(aiData(2), Integer)
                timeout.WriteTimeoutConstant = CType(aiData(3), Integer)
                iOutBufferSize = Marshal.SizeOf(timeout)
                pInBuffer = Marshal.AllocHGlobal(iOutBufferSize)
                Marshal.StructureToPtr(timeout, pInBuffer, True)
            ' Returns the current timeouts as a TMUSB_TIMEOUT.
            Case 2236428
                iInBufferSize = Marshal.SizeOf(timeout)
                pOutBuffer = Marshal.AllocHGlobal(iInBufferSize)
            ' These two codes return one 32-bit value.
            Case 2236416, 2236672
                iInBufferSize = Marshal.SizeOf(iData)
                pOutBuffer = Marshal.AllocHGlobal(iInBufferSize)
            ' Sends and receives nothing; both buffers stay null and only the call's success
            ' counts.
            Case 2236924
                'nothing to handle
            Case Else
                Return -1
        End Select
        ''
        '' do the real work
        ''
        Dim bDeviceIoControl As Boolean

        bDeviceIoControl = NativeMethods.DeviceIoControl(m_CurrentHandle, _
                                                         CInt(iCommand), pInBuffer, iOutBufferSize, _
                                                           pOutBuffer, iInBufferSize, iReturnedByte, IntPtr.Zero)


        ' Only a successful call fills aobjIn(0), as an Integer array: one element for 16- and
        ' 32-bit results, four for timeouts. Codes that only send data leave it unset.
        If bDeviceIoControl = True Then
            Select Case iCommand
                Case 2236492, 2236608, 2236612
                    aiData = New Integer() {Marshal.ReadInt16(pOutBuffer)}
                    aobjIn(0) = aiData
                Case 2236428
                    timeout = CType(Marshal.PtrToStructure(pOutBuffer, GetType(TMUSB_TIMEOUT)), TMUSB_TIMEOUT)
                    aiData = New Integer() {timeout.ReadTimeoutMultiplier, timeout.ReadTimeoutConstant, timeout.WriteTimeoutMultiplier, timeout.WriteTimeoutConstant}
                    aobjIn(0) = aiData
                Case 2236416, 2236672
                    aiData = New Integer() {Marshal.ReadInt32(pOutBuffer)}
                    aobjIn(0) = aiData
            End Select
            iErrorCode = 0
        End If
        ' Both buffers are freed whether or not the call succeeded; the zero checks skip buffers
        ' that were never allocated.
        If Not pOutBuffer = IntPtr.Zero Then
            Marshal.FreeHGlobal(pOutBuffer)
            pOutBuffer = IntPtr.Zero
        End If
        If Not pInBuffer = IntPtr.Zero Then
            Marshal.FreeHGlobal(pInBuffer)
            pOutBuffer = IntPtr.Zero
        End If
        NativeDeviceIoControl = iErrorCode
    End Function


    ''' <summary>
    ''' Adapts a caller's value to the form NativeDeviceIoControl expects. Only 2236616 changes it,
    ''' wrapping a single Integer into a one-element array; every other code returns objValue
    ''' unchanged. Being Overridable, a derived class may replace this mapping.
    ''' </summary>
    Protected Overridable Function GetIoParameterObject(ByVal iCommand As Integer, ByVal objValue As Object) As Object
        Dim o As Object = objValue

        Select Case (iCommand)
            Case 2236612
                o = objValue
            Case 2236616
                o = New Integer() {CType(objValue, Integer)}
            Case 2236924
                o = objValue
            Case 2236432
                If (CType(objValue, Integer())).Length = 4 Then
                    o = objValue
                End If
            Case 2236608
                o = objValue
        End Select
        Return o
    End Function
    ''' <summary>
    ''' Calls made here and reads in PortReadImpl are serialised by SyncLock Me. Exceptions from the
    ''' native call are swallowed, so a failure shows only as an empty aobjIn reaching
    ''' GetIoResultObject.
    ''' </summary>
    Protected Overridable Function DeviceIoControl(ByVal iCommand As Integer, ByVal objValue As Object) As Object

        '' Get the IO parameter to be passed for DeviceIoControl
        Dim aobjIn(0) As Object
        Dim o As Object = GetIoParameterObject(iCommand, objValue)

        SyncLock (Me)
            Try
                NativeDeviceIoControl(iCommand, o, aobjIn)
            Catch ex As Exception

            End Try

        End SyncLock

        '' Get unified return value
        Return (GetIoResultObject(iCommand, aobjIn))
    End Function
    ''' <summary>
    ''' Returns the first array element for 2236612 and 2236608 and Nothing for every other code. If
    ''' the native call failed, objIn(0) is Nothing, TryCast yields Nothing and indexing it throws.
    ''' </summary>
    Protected Overridable Function GetIoResultObject(ByVal iCommand As Integer, ByVal objIn() As Object) As Object
        Dim objValue As Object = Nothing
        '' Get the IO result into objValue
        Select Case iCommand
            Case 2236612
                Dim ai() As Integer = TryCast(objIn(0), Integer())
                objValue = ai(0)
            Case 2236608
                Dim ai() As Integer = TryCast(objIn(0), Integer())
                objValue = ai(0)
        End Select
        '' return
        GetIoResultObject = objValue
    End Function

    ''' <summary>
    ''' Issues query 2236608 and discards the value; there is no Catch here, so an exception from
    ''' GetIoResultObject reaches the caller.
    ''' </summary>
    Protected Overridable Sub InitializeFlowSupport()
        Dim o As Integer = CInt(DeviceIoControl(2236608, _
                            Nothing))
    End Sub
    ''' <summary>
    ''' Returns 3 when bit 0 of the 16-bit value from query 2236612 is set, 0 when it is clear, and
    ''' 4 when the query throws, which includes a failed native call. For a returned 5, 5 And 1 = 1
    ''' gives 3.
    ''' </summary>
    Protected Function CheckPowerStatusImpl() As Integer
        Dim iPowerStatus As Integer = 0
        Try
            If (CInt(DeviceIoControl(2236612, Nothing)) And 1) = 1 Then
                iPowerStatus = 3
            End If
        Catch ex As Exception
            iPowerStatus = 4
        End Try
        Return iPowerStatus
    End Function

    ''' <summary>
    ''' Success needs the whole chain: a handle other than -1, a SafeFileHandle that takes ownership
    ''' of it and a FileStream over that. Any broken link leaves m_objFileStream Nothing, and
    ''' ClosePort then releases what was created and resets the handle. Only on success is the name
    ''' recorded, which enables the status query in CTSHolding and DsrHolding.
    ''' </summary>
    Public Function OpenPort(ByVal szPort As String) As Boolean

        Try
            m_CurrentHandle = NativeMethods.CreateFile(szPort, _
                                            GENERIC_WRITE Or GENERIC_READ, _
                                        OPEN_EXISTING, _
                                          IntPtr.Zero, _
                                  System.IO.FileMode.OpenOrCreate, _
                                  0, _
                                             IntPtr.Zero)
        Catch ex As Exception
            m_CurrentHandle = CType(-1, IntPtr)
        End Try

        If Not m_CurrentHandle = CType(-1, IntPtr) Then
            Try
                ' ownsHandle True ties the native handle to this wrapper; from here ClosePort
                ' releases it through the wrapper instead of CloseHandle.
                m_CurrentSafeHandle = New SafeFileHandle(m_CurrentHandle, True)
            Catch ex As Exception
                m_CurrentSafeHandle = Nothing
            End Try
            If Not m_CurrentSafeHandle Is Nothing Then
                Try
                    m_objFileStream = New System.IO.FileStream(m_CurrentSafeHandle, System.IO.FileAccess.ReadWrite)
                Catch ex As Exception
                    m_objFileStream = Nothing
                End Try
            End If


        End If

        If Not m_objFileStream Is Nothing Then
            m_szPortName = szPort
            OpenPort = True
        Else
            ClosePort()
            OpenPort = False
        End If

    End Function


    ''' <summary>
    ''' Writes the whole array; returns False when no stream is open or the write throws, including
    ''' for a Nothing array.
    ''' </summary>
    Public Function Write(ByVal arrbytes() As Byte) As Boolean
        If Not m_objFileStream Is Nothing Then
            Try
                m_objFileStream.Write(arrbytes, 0, arrbytes.Length)
                Write = True
            Catch ex As Exception
                Write = False
            End Try
        Else
            Write = False
        End If
    End Function

    ''' <summary>
    ''' Fills at most arrbytes.Length bytes from index 0; returns 0 for a Nothing array, a closed
    ''' port or a read that throws.
    ''' </summary>
    Public Function Read(ByRef arrbytes() As Byte) As Integer
        Dim iReadLen As Integer = 0
        If Not arrbytes Is Nothing Then
            If Not m_objFileStream Is Nothing Then
                Try
                    iReadLen = m_objFileStream.Read(arrbytes, 0, arrbytes.Length)
                Catch ex As Exception
                    iReadLen = 0
                End Try

            Else
                iReadLen = 0
            End If
        End If
        Return iReadLen
    End Function


    ''' <summary>
    ''' Writes iLength bytes from iOffset straight through the native handle, bypassing the
    ''' FileStream. The slice is copied into a new array starting at 0 so the native call gets just
    ''' those bytes; iLength 0 gives an empty buffer, and an out-of-range slice makes Array.Copy
    ''' throw.
    ''' </summary>
    Function NativeWriteFile(ByVal abyData As Byte(), ByVal iOffset As Integer, ByVal iLength As Integer) As Integer
        Dim iWriteLen As UInteger = 0
        Dim abyBuff() As Byte = New Byte(iLength - 1) {}

        Array.Copy(abyData, iOffset, abyBuff, 0, iLength)
        ''
        NativeMethods.WriteFile(m_CurrentHandle, abyBuff, iLength, iWriteLen, IntPtr.Zero)

        NativeWriteFile = iWriteLen
    End Function
    ''' <summary>
    ''' Shared, so it only returns the new handle and changes no instance state.
    ''' </summary>
    Private Shared Function NativePortOpen(ByVal strPortName As String) As IntPtr
        NativePortOpen = NativeMethods.CreateFile(strPortName, _
                                    GENERIC_WRITE Or GENERIC_READ, _
                                    OPEN_EXISTING, _
                                      IntPtr.Zero, _
                              OPEN_EXISTING, _
                                                   0, _
                                       IntPtr.Zero)
    End Function
    ''' <summary>
    ''' Sends {0, m_iInputTimeout, 0, m_iOutputTimeout} through code 2236432, which maps them onto
    ''' the TMUSB_TIMEOUT fields in order; with the defaults both constants are 300 and both
    ''' multipliers 0.
    ''' </summary>
    Protected Sub InitializeTimeout()
        Dim aData() As Integer = {0, _
                           m_iInputTimeout, _
                           0, _
                           m_iOutputTimeout}
        Dim o As Object = DeviceIoControl(2236432, aData)
    End Sub
    ''' <summary>
    ''' Closes the raw handle only; m_CurrentHandle keeps its value and the stream and
    ''' SafeFileHandle are untouched, so ClosePort is what resets all state.
    ''' </summary>
    Public Sub NativePortClose()
        If Not m_CurrentHandle = CType(-1, IntPtr) Then
            NativeMethods.CloseHandle(m_CurrentHandle)
        End If
    End Sub
    ''' <summary>
    ''' bFlow False sends 2 and True sends 0 through code 2236616; GetIoParameterObject wraps the
    ''' value in the one-element array NativeDeviceIoControl requires.
    ''' </summary>
    Protected Sub SetFlow(ByVal bFlow As Boolean)
        '' If flow control is set up, we need to raise/lower RTS
        ''
        Dim iData As Integer = 0
        If bFlow = False Then iData = 2
        Dim o As Object = DeviceIoControl(2236616, iData)
    End Sub
    ''' <summary>
    ''' A negative result from NativeReadFile, which means its status query failed, marks the port
    ''' disconnected and is reported as 0 bytes; an exception also leaves 0.
    ''' </summary>
    Protected Function PortReadImpl(ByVal abyDataBuffer() As Byte, ByVal iLength As Integer) As Integer
        ' API call
        Dim rc As Integer = 0
        SyncLock Me
            Try
                rc = NativeReadFile(abyDataBuffer, iLength)
                '' check for offline or powered off failure
                If rc < 0 Then
                    m_bPortConnect = False
                    rc = 0
                End If
            Catch ex As Exception

            End Try
        End SyncLock
        Return rc
    End Function
    ''' <summary>
    ''' Issues query 2236612 first and returns -1 if it fails, without reading; the queried value is
    ''' not inspected. Otherwise reads up to iSize bytes through the raw handle, bypassing the
    ''' FileStream, and returns the count, which stays 0 if the handle is -1 or ReadFile throws.
    ''' </summary>
    Public Function NativeReadFile(ByVal abyBuffer() As Byte, ByVal iSize As Integer) As Integer
        Dim sRc As UInteger = 0
        Dim aobjIn(0) As Object
        Dim iCommandReturn As Integer = NativeDeviceIoControl(2236612, Nothing, aobjIn)
        If iCommandReturn < 0 Then
            Return -1
        End If
        If Not m_CurrentHandle = CType(-1, IntPtr) Then
            Try
                NativeMethods.ReadFile(m_CurrentHandle, abyBuffer, iSize, sRc, IntPtr.Zero)
            Catch ex As Exception

            End Try

        End If
        Return sRc

    End Function

    ''' <summary>
    ''' True only when a stream exists and its Flush completes without throwing.
    ''' </summary>
    Public Function Flush() As Boolean
        Flush = False
        If Not m_objFileStream Is Nothing Then
            Try
                m_objFileStream.Flush()
                Flush = True
            Catch ex As Exception

            End Try
        End If
    End Function

    ''' <summary>
    ''' Writes iCount bytes from iOffset; False when no stream is open or the write throws, for
    ''' example for a range outside the array.
    ''' </summary>
    Public Function Write(ByVal arrbytes() As Byte, ByVal iOffset As Integer, ByVal iCount As Integer) As Boolean
        If Not m_objFileStream Is Nothing Then
            Try
                m_objFileStream.Write(arrbytes, iOffset, iCount)
                Write = True
            Catch ex As Exception
                Return False
            End Try
        Else
            Write = False
        End If
    End Function

    ''' <summary>
    ''' Works on a closed or half-opened port, since each step checks what exists and swallows
    ''' exceptions. The stream is closed before the SafeFileHandle it wraps, and CloseHandle is used
    ''' only when no SafeFileHandle owns the raw handle. Resetting the handle to -1 at the end makes
    ''' IsOpen report False.
    ''' </summary>
    Public Sub ClosePort()
        m_szPortName = String.Empty

        If Not m_objFileStream Is Nothing Then
            Try

                m_objFileStream.Close()
            Catch ex As Exception

            End Try

            Try
                m_objFileStream.Dispose()
            Catch ex As Exception

            End Try


            m_objFileStream = Nothing
        End If

        If m_CurrentSafeHandle Is Nothing AndAlso Not m_CurrentHandle = CType(-1, IntPtr) Then
            Try
                NativeMethods.CloseHandle(m_CurrentHandle)
            Catch ex As Exception

            End Try

        End If

        If Not m_CurrentSafeHandle Is Nothing Then

            Try

                m_CurrentSafeHandle.Close()
            Catch ex As Exception

            End Try
            Try
                m_CurrentSafeHandle.Dispose()
            Catch ex As Exception

            End Try


            m_CurrentSafeHandle = Nothing
        End If
        m_CurrentHandle = CType(-1, IntPtr)
    End Sub

End Class
