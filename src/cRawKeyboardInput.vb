Imports System.Runtime.InteropServices

''' <summary>
''' Reads keyboard-wedge devices (such as proximity readers) through Windows raw input. Keystrokes
''' from a device whose vendor and product ids match a filter are gathered into that filter's buffer
''' until its terminator arrives, then raised as one OnBuffer; while such a key is down m_IsKeyDown
''' is True, so the form's own key handling can leave the keystroke alone.
''' </summary>
Public Class cRawKeyboardInput

    Public Class KeyBufferEventArgs
        Inherits EventArgs

        Private m_eDeviceType As cKeyboardWedge.ReaderTypes
        Private m_szTrack1 As String

        Public Sub New(ByVal eDeviceType As cKeyboardWedge.ReaderTypes, ByVal szTrack1 As String)
            m_eDeviceType = eDeviceType
            m_szTrack1 = szTrack1
        End Sub

        Public ReadOnly Property DeviceType() As cKeyboardWedge.ReaderTypes
            Get
                Return m_eDeviceType
            End Get
        End Property

        Public ReadOnly Property Track1() As String
            Get
                Return m_szTrack1
            End Get
        End Property

        ''' <summary>
        ''' Keyboard-wedge devices send a single track.
        ''' </summary>
        Public ReadOnly Property Track2() As String
            Get
                Return String.Empty
            End Get
        End Property

        Public ReadOnly Property Track3() As String
            Get
                Return String.Empty
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One device to capture and what to do with its keystrokes.
    ''' </summary>
    Private Class cFilter
        Public m_szDeviceId As String
        Public m_eDeviceType As cKeyboardWedge.ReaderTypes
        Public m_szTerminator As String
        Public m_bRemoveTerminator As Boolean
        Public m_eLogType As cLog.eLogType
        Public m_bAsHex As Boolean
        Public m_objBuffer As New Text.StringBuilder
    End Class

    Public Event OnBuffer(ByVal sender As Object, ByVal e As KeyBufferEventArgs)

    ''' <summary>
    ''' True from the key-down to the key-up of a key on a filtered device.
    ''' </summary>
    Public m_IsKeyDown As Boolean = False

    Private m_arrFilters As New Dictionary(Of String, cFilter)
    Private m_arrDeviceNames As New Dictionary(Of IntPtr, String)
    Private m_bOpen As Boolean = False
    Private m_szAppPath As String = String.Empty
    Private m_szInstanceGUID As String = String.Empty

    Private Const VK_RETURN As Integer = &HD
    Private Const VK_TAB As Integer = &H9
    Private Const MAPVK_VK_TO_CHAR As Integer = 2

    Private Shared Function DeviceId(ByVal szVID As String, ByVal szPID As String) As String
        Return ("VID_" & szVID & "&PID_" & szPID).ToUpper
    End Function

    ''' <summary>
    ''' Captures the device with these (hex) vendor and product ids. A filter already there for the
    ''' device is replaced.
    ''' </summary>
    Public Sub AddFilter(ByVal szVID As String, ByVal szPID As String, ByVal eDeviceType As cKeyboardWedge.ReaderTypes, ByVal szTerminator As String,
                         ByVal bRemoveTerminator As Boolean, ByVal eLogType As cLog.eLogType, ByVal bAsHex As Boolean)
        Dim objFilter As New cFilter
        objFilter.m_szDeviceId = DeviceId(szVID, szPID)
        objFilter.m_eDeviceType = eDeviceType
        objFilter.m_szTerminator = szTerminator
        objFilter.m_bRemoveTerminator = bRemoveTerminator
        objFilter.m_eLogType = eLogType
        objFilter.m_bAsHex = bAsHex
        SyncLock m_arrFilters
            m_arrFilters(objFilter.m_szDeviceId) = objFilter
        End SyncLock
    End Sub

    Public Sub RemoveFilter(ByVal szVID As String, ByVal szPID As String)
        SyncLock m_arrFilters
            m_arrFilters.Remove(DeviceId(szVID, szPID))
        End SyncLock
    End Sub

    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return m_bOpen
        End Get
    End Property

    ''' <summary>
    ''' Asks Windows to send the keyboards' raw input to hWnd, also while it is not in front.
    ''' </summary>
    Public Function Open(ByVal hWnd As IntPtr, ByVal szInstanceGUID As String, ByVal szAppPath As String) As Boolean
        m_szAppPath = szAppPath
        m_szInstanceGUID = szInstanceGUID
        Try
            m_bOpen = Register(NativeMethods.RIDEV_INPUTSINK, hWnd)
        Catch ex As Exception
            cLog.Log(m_szAppPath, cLog.eLogType.eKeyboardInput, "cRawKeyboardInput.Open " & m_szInstanceGUID & " Ex: " & ex.Message)
            m_bOpen = False
        End Try
        Return m_bOpen
    End Function

    Private Shared Function Register(ByVal iFlags As Integer, ByVal hWnd As IntPtr) As Boolean
        Dim arrDevices(0) As NativeMethods.RAWINPUTDEVICE
        arrDevices(0).usUsagePage = 1     ' generic desktop
        arrDevices(0).usUsage = 6         ' keyboard
        arrDevices(0).dwFlags = iFlags
        arrDevices(0).hwndTarget = hWnd
        Return NativeMethods.RegisterRawInputDevices(arrDevices, 1, Marshal.SizeOf(GetType(NativeMethods.RAWINPUTDEVICE)))
    End Function

    Public Sub Close()
        If m_bOpen Then
            Try
                Register(NativeMethods.RIDEV_REMOVE, IntPtr.Zero)
            Catch ex As Exception
            End Try
            m_bOpen = False
        End If
        m_IsKeyDown = False
        SyncLock m_arrFilters
            For Each objFilter As cFilter In m_arrFilters.Values
                objFilter.m_objBuffer.Length = 0
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Handles one WM_INPUT. True when the keystroke came from a filtered device.
    ''' </summary>
    Public Function ProcessMessage(ByRef m As System.Windows.Forms.Message) As Boolean
        Dim iHeaderSize As Integer = Marshal.SizeOf(GetType(NativeMethods.RAWINPUTHEADER))
        Dim iSize As Integer = 0

        If m_bOpen = False Then
            Return False
        End If
        NativeMethods.GetRawInputData(m.LParam, NativeMethods.RID_INPUT, IntPtr.Zero, iSize, iHeaderSize)
        If iSize <= 0 Then
            Return False
        End If
        Dim pData As IntPtr = Marshal.AllocHGlobal(iSize)
        Try
            If NativeMethods.GetRawInputData(m.LParam, NativeMethods.RID_INPUT, pData, iSize, iHeaderSize) <> iSize Then
                Return False
            End If
            Dim objHeader As NativeMethods.RAWINPUTHEADER = CType(Marshal.PtrToStructure(pData, GetType(NativeMethods.RAWINPUTHEADER)), NativeMethods.RAWINPUTHEADER)
            If objHeader.dwType <> NativeMethods.RIM_TYPEKEYBOARD Then
                Return False
            End If
            Dim objFilter As cFilter = FindFilter(objHeader.hDevice)
            If objFilter Is Nothing Then
                m_IsKeyDown = False
                Return False
            End If
            Dim objKey As NativeMethods.RAWKEYBOARD = CType(Marshal.PtrToStructure(New IntPtr(pData.ToInt64 + iHeaderSize), GetType(NativeMethods.RAWKEYBOARD)), NativeMethods.RAWKEYBOARD)
            If (objKey.Flags And NativeMethods.RI_KEY_BREAK) <> 0 Then
                m_IsKeyDown = False
            Else
                m_IsKeyDown = True
                AddKey(objFilter, objKey.VKey And &HFFFF)
            End If
            Return True
        Finally
            Marshal.FreeHGlobal(pData)
        End Try
    End Function

    ''' <summary>
    ''' The filter whose device id is in this device's name; Nothing for other keyboards.
    ''' </summary>
    Private Function FindFilter(ByVal hDevice As IntPtr) As cFilter
        Dim szName As String = Nothing
        If m_arrDeviceNames.TryGetValue(hDevice, szName) = False Then
            Dim iChars As Integer = 0
            NativeMethods.GetRawInputDeviceInfo(hDevice, NativeMethods.RIDI_DEVICENAME, IntPtr.Zero, iChars)
            szName = String.Empty
            If iChars > 0 Then
                Dim pName As IntPtr = Marshal.AllocHGlobal((iChars + 1) * Marshal.SystemDefaultCharSize)
                Try
                    If NativeMethods.GetRawInputDeviceInfo(hDevice, NativeMethods.RIDI_DEVICENAME, pName, iChars) > 0 Then
                        szName = Marshal.PtrToStringAuto(pName).ToUpper
                    End If
                Finally
                    Marshal.FreeHGlobal(pName)
                End Try
            End If
            m_arrDeviceNames(hDevice) = szName
        End If
        SyncLock m_arrFilters
            For Each objFilter As cFilter In m_arrFilters.Values
                If szName.Contains(objFilter.m_szDeviceId) Then
                    Return objFilter
                End If
            Next
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' Adds the key's character to the filter's buffer and raises OnBuffer when the buffer ends with
    ''' the terminator. Keys without a character (shift and the like) are skipped.
    ''' </summary>
    Private Sub AddKey(ByVal objFilter As cFilter, ByVal iVKey As Integer)
        Dim szChar As String
        Select Case iVKey
            Case VK_RETURN : szChar = vbCr
            Case VK_TAB : szChar = vbTab
            Case &H60 To &H69 : szChar = Chr(&H30 + iVKey - &H60)      ' number pad digits
            Case Else
                Dim iChar As Integer = NativeMethods.MapVirtualKey(iVKey, MAPVK_VK_TO_CHAR) And &HFFFF
                If iChar = 0 Then Return
                szChar = ChrW(iChar)
        End Select
        objFilter.m_objBuffer.Append(szChar)

        Dim szData As String = objFilter.m_objBuffer.ToString
        If objFilter.m_szTerminator.Length > 0 AndAlso szData.EndsWith(objFilter.m_szTerminator) Then
            objFilter.m_objBuffer.Length = 0
            If objFilter.m_bRemoveTerminator Then
                szData = szData.Substring(0, szData.Length - objFilter.m_szTerminator.Length)
            End If
            If objFilter.m_bAsHex = False Then
                szData = cSerialReader.HexToDecimal(szData)
            End If
            cLog.Log(m_szAppPath, objFilter.m_eLogType, "cRawKeyboardInput " & objFilter.m_szDeviceId & " Data: " & szData)
            RaiseEvent OnBuffer(Me, New KeyBufferEventArgs(objFilter.m_eDeviceType, szData))
        End If
    End Sub

End Class
