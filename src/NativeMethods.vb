Imports System.Runtime.InteropServices

''' <summary>
''' Holds the platform calls the device, messaging, service and licence classes make: kernel32,
''' user32 and advapi32, and the card reader, mag swipe, clerk key and one-wire driver DLLs. Every
''' call is a plain declaration; the DLLs are loaded only when a call is first made, so on a machine
''' without them the call throws and the callers' own Try blocks take it.
''' </summary>
Public Class NativeMethods

#Region "kernel32"

    Public Const LPTR As Integer = &H40

    <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function CreateFile(ByVal lpFileName As String,
                                      ByVal dwDesiredAccess As Integer,
                                      ByVal dwShareMode As Integer,
                                      ByVal lpSecurityAttributes As IntPtr,
                                      ByVal dwCreationDisposition As Integer,
                                      ByVal dwFlagsAndAttributes As Integer,
                                      ByVal hTemplateFile As IntPtr) As IntPtr
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function DeviceIoControl(ByVal hDevice As IntPtr,
                                           ByVal dwIoControlCode As Integer,
                                           ByVal lpInBuffer As IntPtr,
                                           ByVal nInBufferSize As Integer,
                                           ByVal lpOutBuffer As IntPtr,
                                           ByVal nOutBufferSize As Integer,
                                           ByRef lpBytesReturned As Integer,
                                           ByVal lpOverlapped As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function ReadFile(ByVal hFile As IntPtr,
                                    <Out()> ByVal lpBuffer() As Byte,
                                    ByVal nNumberOfBytesToRead As Integer,
                                    ByRef lpNumberOfBytesRead As UInteger,
                                    ByVal lpOverlapped As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function WriteFile(ByVal hFile As IntPtr,
                                     ByVal lpBuffer() As Byte,
                                     ByVal nNumberOfBytesToWrite As Integer,
                                     ByRef lpNumberOfBytesWritten As UInteger,
                                     ByVal lpOverlapped As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function CloseHandle(ByVal hObject As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="CancelIo", SetLastError:=True)>
    Public Shared Function CancelIO(ByVal hFile As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="CancelIoEx", SetLastError:=True)>
    Public Shared Function CancelIOEx(ByVal hFile As IntPtr, ByVal lpOverlapped As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function LocalAlloc(ByVal uFlags As Integer, ByVal uBytes As Integer) As IntPtr
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function LocalFree(ByVal hMem As IntPtr) As IntPtr
    End Function

    <DllImport("kernel32.dll", EntryPoint:="CreateEvent", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function WinCreateEvent(ByVal lpEventAttributes As IntPtr,
                                          ByVal bManualReset As Integer,
                                          ByVal bInitialState As Integer,
                                          ByVal lpName As String) As IntPtr
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GetOverlappedResult", SetLastError:=True)>
    Public Shared Function WinGetOverlappedResult(ByVal hFile As IntPtr,
                                                  ByVal lpOverlapped As IntPtr,
                                                  ByRef lpNumberOfBytesTransferred As Int32,
                                                  ByVal bWait As Boolean) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="WaitForSingleObject", SetLastError:=True)>
    Public Shared Function WinWaitForSingleObject(ByVal hHandle As IntPtr, ByVal dwMilliseconds As UInt32) As Int32
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function SetProcessWorkingSetSize(ByVal hProcess As IntPtr,
                                                    ByVal dwMinimumWorkingSetSize As Integer,
                                                    ByVal dwMaximumWorkingSetSize As Integer) As Boolean
    End Function

    <DllImport("kernel32.dll")>
    Public Shared Function GetCurrentProcess() As IntPtr
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function IsWow64Process(ByVal hProcess As IntPtr, ByRef Wow64Process As Boolean) As Boolean
    End Function

    <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function GetModuleHandle(ByVal lpModuleName As String) As IntPtr
    End Function

    <DllImport("kernel32.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function GetProcAddress(ByVal hModule As IntPtr, ByVal lpProcName As String) As IntPtr
    End Function

    <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function LoadLibrary(ByVal lpFileName As String) As IntPtr
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function FreeLibrary(ByVal hModule As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' True when szModule is already loaded in this process and exports szMethod.
    ''' </summary>
    Public Shared Function DoesWin32MethodExist(ByVal szModule As String, ByVal szMethod As String) As Boolean
        Dim hModule As IntPtr = GetModuleHandle(szModule)
        If hModule = IntPtr.Zero Then
            Return False
        End If
        Return GetProcAddress(hModule, szMethod) <> IntPtr.Zero
    End Function

    ''' <summary>
    ''' The Win32 OVERLAPPED block used for asynchronous device reads.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure OVERLAPPED
        Public Internal As IntPtr
        Public InternalHigh As IntPtr
        Public Offset As Integer
        Public OffsetHigh As Integer
        Public hEvent As IntPtr
    End Structure

#End Region

#Region "user32"

    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByRef lParam As COPYDATASTRUCT) As Integer
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    End Function

    ''' <summary>
    ''' The WM_COPYDATA payload: dwData is a caller tag, lpData points at cbData bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure COPYDATASTRUCT
        Public dwData As IntPtr
        Public cbData As Integer
        Public lpData As IntPtr
    End Structure

    ''' <summary>
    ''' Sends one message on a worker thread so that a hung receiver cannot hold the caller for
    ''' longer than the timeout Start is given.
    ''' </summary>
    Public Class cSendMsg
        Private m_hWnd As IntPtr
        Private m_iMsg As Integer
        Private m_iWParam As Integer
        Private m_objData As COPYDATASTRUCT
        Private m_iResult As Integer

        Public Sub New(ByVal hWnd As IntPtr, ByVal iMsg As Integer, ByVal iWParam As Integer, ByVal objData As COPYDATASTRUCT)
            m_hWnd = hWnd
            m_iMsg = iMsg
            m_iWParam = iWParam
            m_objData = objData
        End Sub

        ''' <summary>
        ''' Waits up to iTimeOutSecs seconds and returns the receiver's result, or 0 when it has not
        ''' answered by then.
        ''' </summary>
        Public Function Start(ByVal iTimeOutSecs As Integer) As Integer
            Dim objThread As New Threading.Thread(AddressOf DoSend)
            objThread.IsBackground = True
            objThread.Start()
            If objThread.Join(iTimeOutSecs * 1000) Then
                Return m_iResult
            End If
            Return 0
        End Function

        Private Sub DoSend()
            Try
                m_iResult = SendMessage(m_hWnd, m_iMsg, m_iWParam, m_objData)
            Catch ex As Exception
                m_iResult = 0
            End Try
        End Sub
    End Class

#End Region

#Region "HID devices (hid.dll, setupapi.dll)"

    Public Const DIGCF_PRESENT As Integer = &H2
    Public Const DIGCF_DEVICEINTERFACE As Integer = &H10
    Public Const FILE_FLAG_OVERLAPPED As Integer = &H40000000

    <StructLayout(LayoutKind.Sequential)>
    Public Structure SP_DEVICE_INTERFACE_DATA
        Public cbSize As Integer
        Public InterfaceClassGuid As Guid
        Public Flags As Integer
        Public Reserved As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure HIDP_CAPS
        Public Usage As Short
        Public UsagePage As Short
        Public InputReportByteLength As Short
        Public OutputReportByteLength As Short
        Public FeatureReportByteLength As Short
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=17)>
        Public Reserved() As Short
        Public NumberLinkCollectionNodes As Short
        Public NumberInputButtonCaps As Short
        Public NumberInputValueCaps As Short
        Public NumberInputDataIndices As Short
        Public NumberOutputButtonCaps As Short
        Public NumberOutputValueCaps As Short
        Public NumberOutputDataIndices As Short
        Public NumberFeatureButtonCaps As Short
        Public NumberFeatureValueCaps As Short
        Public NumberFeatureDataIndices As Short
    End Structure

    <DllImport("hid.dll")>
    Public Shared Sub HidD_GetHidGuid(ByRef HidGuid As Guid)
    End Sub

    <DllImport("hid.dll", SetLastError:=True)>
    Public Shared Function HidD_GetPreparsedData(ByVal HidDeviceObject As IntPtr, ByRef PreparsedData As IntPtr) As Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)>
    Public Shared Function HidD_FreePreparsedData(ByVal PreparsedData As IntPtr) As Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)>
    Public Shared Function HidP_GetCaps(ByVal PreparsedData As IntPtr, ByRef Capabilities As HIDP_CAPS) As Integer
    End Function

    <DllImport("hid.dll", SetLastError:=True)>
    Public Shared Function HidD_FlushQueue(ByVal HidDeviceObject As IntPtr) As Boolean
    End Function

    <DllImport("setupapi.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function SetupDiGetClassDevs(ByRef ClassGuid As Guid, ByVal Enumerator As IntPtr, ByVal hwndParent As IntPtr, ByVal Flags As Integer) As IntPtr
    End Function

    <DllImport("setupapi.dll", SetLastError:=True)>
    Public Shared Function SetupDiEnumDeviceInterfaces(ByVal DeviceInfoSet As IntPtr, ByVal DeviceInfoData As IntPtr, ByRef InterfaceClassGuid As Guid,
                                                       ByVal MemberIndex As Integer, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA) As Boolean
    End Function

    <DllImport("setupapi.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function SetupDiGetDeviceInterfaceDetail(ByVal DeviceInfoSet As IntPtr, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA,
                                                           ByVal DeviceInterfaceDetailData As IntPtr, ByVal DeviceInterfaceDetailDataSize As Integer,
                                                           ByRef RequiredSize As Integer, ByVal DeviceInfoData As IntPtr) As Boolean
    End Function

    <DllImport("setupapi.dll", SetLastError:=True)>
    Public Shared Function SetupDiDestroyDeviceInfoList(ByVal DeviceInfoSet As IntPtr) As Boolean
    End Function

#End Region

#Region "Raw input (cRawKeyboardInput)"

    Public Const RIDEV_REMOVE As Integer = &H1
    Public Const RIDEV_INPUTSINK As Integer = &H100
    Public Const RID_INPUT As Integer = &H10000003
    Public Const RIDI_DEVICENAME As Integer = &H20000007
    Public Const RIM_TYPEKEYBOARD As Integer = 1
    Public Const RI_KEY_BREAK As Short = 1

    <StructLayout(LayoutKind.Sequential)>
    Public Structure RAWINPUTDEVICE
        Public usUsagePage As Short
        Public usUsage As Short
        Public dwFlags As Integer
        Public hwndTarget As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure RAWINPUTHEADER
        Public dwType As Integer
        Public dwSize As Integer
        Public hDevice As IntPtr
        Public wParam As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure RAWKEYBOARD
        Public MakeCode As Short
        Public Flags As Short
        Public Reserved As Short
        Public VKey As Short
        Public Message As Integer
        Public ExtraInformation As Integer
    End Structure

    <DllImport("user32.dll", SetLastError:=True)>
    Public Shared Function RegisterRawInputDevices(ByVal pRawInputDevices() As RAWINPUTDEVICE, ByVal uiNumDevices As Integer, ByVal cbSize As Integer) As Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Public Shared Function GetRawInputData(ByVal hRawInput As IntPtr, ByVal uiCommand As Integer, ByVal pData As IntPtr, ByRef pcbSize As Integer, ByVal cbSizeHeader As Integer) As Integer
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function GetRawInputDeviceInfo(ByVal hDevice As IntPtr, ByVal uiCommand As Integer, ByVal pData As IntPtr, ByRef pcbSize As Integer) As Integer
    End Function

    <DllImport("user32.dll")>
    Public Shared Function MapVirtualKey(ByVal uCode As Integer, ByVal uMapType As Integer) As Integer
    End Function

#End Region

#Region "advapi32"

    <DllImport("advapi32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function OpenSCManager(ByVal lpMachineName As String, ByVal lpDatabaseName As String, ByVal dwDesiredAccess As Integer) As IntPtr
    End Function

    <DllImport("advapi32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function OpenService(ByVal hSCManager As IntPtr, ByVal lpServiceName As String, ByVal dwDesiredAccess As Integer) As IntPtr
    End Function

    <DllImport("advapi32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function CreateService(ByVal hSCManager As IntPtr,
                                         ByVal lpServiceName As String,
                                         ByVal lpDisplayName As String,
                                         ByVal dwDesiredAccess As Integer,
                                         ByVal dwServiceType As Integer,
                                         ByVal dwStartType As Integer,
                                         ByVal dwErrorControl As Integer,
                                         ByVal lpBinaryPathName As String,
                                         ByVal lpLoadOrderGroup As String,
                                         ByVal lpdwTagId As IntPtr,
                                         ByVal lpDependencies As String,
                                         ByVal lpServiceStartName As String,
                                         ByVal lpPassword As String) As IntPtr
    End Function

    <DllImport("advapi32.dll", SetLastError:=True)>
    Public Shared Function DeleteService(ByVal hService As IntPtr) As Boolean
    End Function

    <DllImport("advapi32.dll", SetLastError:=True)>
    Public Shared Function CloseServiceHandle(ByVal hSCObject As IntPtr) As Boolean
    End Function

#End Region

#Region "Contactless card reader (cACR120UReader)"

    ''' <summary>
    ''' Status block the reader fills in ACR120_Status.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure tReaderStatus
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)>
        Public m_arrStatus() As Byte
    End Structure

    ''' <summary>
    ''' The reader library for 32-bit processes.
    ''' </summary>
    Public Class ACR120U32
        Private Const DLL As String = "ACR120U.dll"

        <DllImport(DLL)>
        Public Shared Function ACR120_Open(ByVal iReaderPort As cACR120UReader.PORTS) As Short
        End Function

        <DllImport(DLL)>
        Public Shared Function ACR120_Close(ByVal hReader As Short) As Short
        End Function

        <DllImport(DLL)>
        Public Shared Function ACR120_RequestDLLVersion(ByRef pVersionInfoLen As Byte, ByRef pVersionInfo As Byte) As Short
        End Function

        <DllImport(DLL)>
        Public Shared Function ACR120_Status(ByVal hReader As Short, ByRef pFirmwareVersion As Byte, ByRef pReaderStatus As tReaderStatus) As Short
        End Function

        <DllImport(DLL)>
        Public Shared Function ACR120_Select(ByVal hReader As Short, ByRef pResultTagType As Byte, ByRef pResultTagLength As Byte, ByRef pResultSN As Byte) As Short
        End Function

        <DllImport(DLL)>
        Public Shared Function ACR120_Login(ByVal hReader As Short, ByVal Sector As Byte, ByVal KeyType As cACR120UReader.KEYTYPES, ByVal StoredNo As Byte, ByRef pKey As Byte) As Short
        End Function

        <DllImport(DLL)>
        Public Shared Function ACR120_Read(ByVal hReader As Short, ByVal Block As Byte, ByRef pBlockData As Byte) As Short
        End Function
    End Class

    ''' <summary>
    ''' The reader library for 64-bit processes; the same calls as ACR120U32.
    ''' </summary>
    Public Class ACR120U64
        Private Const DLL As String = "ACR120U64.dll"

        <DllImport(DLL)>
        Public Shared Function ACR120_Open(ByVal iReaderPort As cACR120UReader.PORTS) As Short
        End Function

        <DllImport(DLL)>
        Public Shared Function ACR120_Close(ByVal hReader As Short) As Short
        End Function

        <DllImport(DLL)>
        Public Shared Function ACR120_RequestDLLVersion(ByRef pVersionInfoLen As Byte, ByRef pVersionInfo As Byte) As Short
        End Function

        <DllImport(DLL)>
        Public Shared Function ACR120_Status(ByVal hReader As Short, ByRef pFirmwareVersion As Byte, ByRef pReaderStatus As tReaderStatus) As Short
        End Function

        <DllImport(DLL)>
        Public Shared Function ACR120_Select(ByVal hReader As Short, ByRef pResultTagType As Byte, ByRef pResultTagLength As Byte, ByRef pResultSN As Byte) As Short
        End Function

        <DllImport(DLL)>
        Public Shared Function ACR120_Login(ByVal hReader As Short, ByVal Sector As Byte, ByVal KeyType As cACR120UReader.KEYTYPES, ByVal StoredNo As Byte, ByRef pKey As Byte) As Short
        End Function

        <DllImport(DLL)>
        Public Shared Function ACR120_Read(ByVal hReader As Short, ByVal Block As Byte, ByRef pBlockData As Byte) As Short
        End Function
    End Class

#End Region

#Region "Mag swipe, clerk key and hardware id DLLs"

    ''' <summary>
    ''' i700 mag swipe (cZonalMagReader): non-zero when a swipe was waiting; fills the flags and the
    ''' two data buffers.
    ''' </summary>
    <DllImport("i71dll.dll")>
    Public Shared Function readSwipeIfAvailable(ByVal arrFlags() As Byte, ByVal arrData1() As Byte, ByVal arrData2() As Byte) As Integer
    End Function

    ''' <summary>
    ''' Contactless clerk key on the UPX500 terminal; 0 when a key was read into lClerkID.
    ''' </summary>
    <DllImport("UPX500.dll")>
    Public Shared Function GetContactLessClerkKey_UPX500(ByRef cClerkRFID As Byte, ByRef lClerkID As Long) As Integer
    End Function

    ''' <summary>
    ''' Contactless clerk key on the UPV5500 terminal; 0 when a key was read into lClerkID.
    ''' </summary>
    <DllImport("UPV5500.dll")>
    Public Shared Function GetContactLessClerkKey_UPV5500(ByRef cClerkRFID As Byte, ByRef lClerkID As Long) As Integer
    End Function

    <DllImport("HardwareID.dll", CharSet:=CharSet.Ansi)>
    Public Shared Sub SetLicenseKey(ByVal szKey As String)
    End Sub

    <DllImport("HardwareID.dll", CharSet:=CharSet.Ansi)>
    Public Shared Function GetHardwareID(ByVal bHDD As Boolean, ByVal bNIC As Boolean, ByVal bCPU As Boolean, ByVal bBIOS As Boolean, ByVal szKey As String) As <MarshalAs(UnmanagedType.BStr)> String
    End Function

    <DllImport("HardwareID.dll", CharSet:=CharSet.Ansi)>
    Public Shared Function GetHardwareID2(ByVal bHDD As Boolean, ByVal bNIC As Boolean, ByVal bCPU As Boolean, ByVal bBIOS As Boolean) As <MarshalAs(UnmanagedType.BStr)> String
    End Function

#End Region

End Class
