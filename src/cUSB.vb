Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles

''' <summary>
''' One USB HID device (mag swipe, scanner, Dallas key reader or rear display) found on a mapped
''' USB port. The device is listed through setupapi, opened with CreateFile and read and written a
''' report at a time through a FileStream over its handle.
''' </summary>
Public Class cUSB

    Public Enum enumError
        eNoError = 0
        eNOHandle = 1
        eReadError = 2
    End Enum

    ''' <summary>
    ''' A HID device path with the report sizes and usage page its descriptor gives.
    ''' </summary>
    Public Class cDeviceInfo
        Public Enum eNumDeviceType
            eHIDMagSwipe = 0
            eHIDScanner = 1
            eHIDDallas = 2
            eRearDisplay = 3
        End Enum

        Public m_szDevicePath As String = String.Empty
        Public m_eDeviceType As eNumDeviceType
        Public m_iUsagePage As Integer
        Public m_iInputReportLength As Integer
        Public m_iOutputReportLength As Integer
    End Class

    ''' <summary>
    ''' One input report; byte 0 is the report id.
    ''' </summary>
    Public Class InputReport
        Private m_arrData() As Byte

        Public Sub New(ByVal arrData() As Byte)
            m_arrData = arrData
        End Sub

        Public ReadOnly Property Data() As Byte()
            Get
                Return m_arrData
            End Get
        End Property

        ''' <summary>
        ''' The report's text after the report id: zero bytes dropped, CR and LF trimmed.
        ''' </summary>
        Public ReadOnly Property StringData() As String
            Get
                Dim objText As New Text.StringBuilder
                If m_arrData IsNot Nothing Then
                    For i As Integer = 1 To m_arrData.Length - 1
                        If m_arrData(i) <> 0 Then objText.Append(Chr(m_arrData(i)))
                    Next
                End If
                Return objText.ToString.Trim(Chr(13), Chr(10))
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One card swipe: the ISO tracks found in the report text, without their sentinels.
    ''' </summary>
    Public Class cMSRData
        Public m_eError As enumError = enumError.eNoError
        Public m_szTk1MDataStr As String = String.Empty
        Public m_szTk2MDataStr As String = String.Empty
        Public m_szTk3MDataStr As String = String.Empty
        ''' <summary>
        ''' Count of non-zero data bytes in the report.
        ''' </summary>
        Public TotalBytes As Integer

        Public Sub New(ByVal eError As enumError)
            m_eError = eError
        End Sub

        ''' <summary>
        ''' "%" opens track 1, ";" track 2 (track 3 when track 2 is already read), "+" track 3 and
        ''' "?" closes the open track. "%B1^A?;1=2?" gives track 1 "B1^A" and track 2 "1=2".
        ''' </summary>
        Public Sub New(ByVal objReport As InputReport)
            Dim szText As String = objReport.StringData
            Dim arrTracks() As String = {String.Empty, String.Empty, String.Empty}
            Dim iTrack As Integer = -1

            TotalBytes = szText.Length
            For Each ch As Char In szText
                Select Case ch
                    Case "%"c : iTrack = 0
                    Case ";"c : iTrack = If(arrTracks(1).Length > 0, 2, 1)
                    Case "+"c : iTrack = 2
                    Case "?"c : iTrack = -1
                    Case Else
                        If iTrack >= 0 Then arrTracks(iTrack) &= ch
                End Select
            Next
            m_szTk1MDataStr = arrTracks(0)
            m_szTk2MDataStr = arrTracks(1)
            m_szTk3MDataStr = arrTracks(2)
        End Sub
    End Class

    Private m_szAppPath As String = String.Empty
    Private m_objDeviceInfo As cDeviceInfo = Nothing
    Private m_objHandle As SafeFileHandle = Nothing
    Private m_objStream As IO.FileStream = Nothing
    Private m_arrReadBuffer() As Byte = Nothing
    Private m_objPendingRead As IAsyncResult = Nothing

    Public Sub New(ByVal szAppPath As String)
        m_szAppPath = szAppPath
    End Sub

    Private Sub Log(ByVal szMessage As String)
        cLog.Log(m_szAppPath, cLog.eLogType.eHIDDevice, szMessage)
    End Sub

    ''' <summary>
    ''' The usage pages a device of each type reports: HID barcode scanner page for scanners, the
    ''' magnetic stripe page or a vendor page for mag swipes, the auxiliary display page or a vendor
    ''' page for rear displays, and a vendor page for Dallas key readers.
    ''' </summary>
    Private Shared Function UsagePageFits(ByVal iUsagePage As Integer, ByVal eDeviceType As cDeviceInfo.eNumDeviceType) As Boolean
        Dim bVendor As Boolean = iUsagePage >= &HFF00
        Select Case eDeviceType
            Case cDeviceInfo.eNumDeviceType.eHIDScanner
                Return iUsagePage = &H8C
            Case cDeviceInfo.eNumDeviceType.eHIDMagSwipe
                Return iUsagePage = &H8E OrElse bVendor
            Case cDeviceInfo.eNumDeviceType.eRearDisplay
                Return iUsagePage = &H14 OrElse bVendor
            Case Else
                Return bVendor
        End Select
    End Function

    ''' <summary>
    ''' The HID devices of eDeviceType whose device path contains szUSBPort (the mapping of the
    ''' configured USB port). lPortNum is the caller's serial port number; HID devices have none, so
    ''' it does not narrow the list. Empty when nothing fits or HID is not available.
    ''' </summary>
    Public Function GetDevicesList(ByVal szUSBPort As String, ByVal lPortNum As Integer, ByVal eDeviceType As cDeviceInfo.eNumDeviceType) As Collection
        Dim objDevices As New Collection
        Dim hDevInfo As IntPtr = IntPtr.Zero

        Try
            Dim objHidGuid As Guid
            NativeMethods.HidD_GetHidGuid(objHidGuid)
            hDevInfo = NativeMethods.SetupDiGetClassDevs(objHidGuid, IntPtr.Zero, IntPtr.Zero, NativeMethods.DIGCF_PRESENT Or NativeMethods.DIGCF_DEVICEINTERFACE)
            Dim objInterface As New NativeMethods.SP_DEVICE_INTERFACE_DATA
            objInterface.cbSize = Marshal.SizeOf(objInterface)
            Dim iIndex As Integer = 0
            While NativeMethods.SetupDiEnumDeviceInterfaces(hDevInfo, IntPtr.Zero, objHidGuid, iIndex, objInterface)
                iIndex += 1
                Dim szPath As String = GetDevicePath(hDevInfo, objInterface)
                If szPath.ToLower.Contains(szUSBPort.ToLower) Then
                    Dim objInfo As cDeviceInfo = ReadCaps(szPath)
                    If objInfo IsNot Nothing AndAlso UsagePageFits(objInfo.m_iUsagePage, eDeviceType) Then
                        objInfo.m_eDeviceType = eDeviceType
                        objDevices.Add(objInfo)
                    End If
                End If
            End While
        Catch ex As Exception
            Log("GetDevicesList Ex: " & ex.Message)
        Finally
            If hDevInfo <> IntPtr.Zero Then
                Try
                    NativeMethods.SetupDiDestroyDeviceInfoList(hDevInfo)
                Catch ex As Exception
                End Try
            End If
        End Try
        Return objDevices
    End Function

    Private Shared Function GetDevicePath(ByVal hDevInfo As IntPtr, ByRef objInterface As NativeMethods.SP_DEVICE_INTERFACE_DATA) As String
        Dim iSize As Integer = 0
        NativeMethods.SetupDiGetDeviceInterfaceDetail(hDevInfo, objInterface, IntPtr.Zero, 0, iSize, IntPtr.Zero)
        Dim pDetail As IntPtr = Marshal.AllocHGlobal(iSize)
        Try
            ' cbSize of SP_DEVICE_INTERFACE_DETAIL_DATA: the DWORD plus one character, padded
            Marshal.WriteInt32(pDetail, If(IntPtr.Size = 8, 8, 4 + Marshal.SystemDefaultCharSize))
            If NativeMethods.SetupDiGetDeviceInterfaceDetail(hDevInfo, objInterface, pDetail, iSize, iSize, IntPtr.Zero) Then
                Return Marshal.PtrToStringAuto(New IntPtr(pDetail.ToInt64 + 4))
            End If
        Finally
            Marshal.FreeHGlobal(pDetail)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Reads the usage page and report sizes of the device at szPath; Nothing when it can't be
    ''' queried.
    ''' </summary>
    Private Shared Function ReadCaps(ByVal szPath As String) As cDeviceInfo
        Dim objInfo As cDeviceInfo = Nothing
        Using objHandle As SafeFileHandle = OpenHandle(szPath, 0, 0)
            Dim pPreparsed As IntPtr = IntPtr.Zero
            If objHandle.IsInvalid = False AndAlso NativeMethods.HidD_GetPreparsedData(objHandle.DangerousGetHandle, pPreparsed) Then
                Dim objCaps As New NativeMethods.HIDP_CAPS
                NativeMethods.HidP_GetCaps(pPreparsed, objCaps)
                NativeMethods.HidD_FreePreparsedData(pPreparsed)
                objInfo = New cDeviceInfo
                objInfo.m_szDevicePath = szPath
                objInfo.m_iUsagePage = objCaps.UsagePage And &HFFFF
                objInfo.m_iInputReportLength = objCaps.InputReportByteLength
                objInfo.m_iOutputReportLength = objCaps.OutputReportByteLength
            End If
        End Using
        Return objInfo
    End Function

    Private Shared Function OpenHandle(ByVal szPath As String, ByVal iAccess As Integer, ByVal iFlags As Integer) As SafeFileHandle
        Const FILE_SHARE_READ_WRITE As Integer = 3
        Const OPEN_EXISTING As Integer = 3
        Return New SafeFileHandle(NativeMethods.CreateFile(szPath, iAccess, FILE_SHARE_READ_WRITE, IntPtr.Zero, OPEN_EXISTING, iFlags, IntPtr.Zero), True)
    End Function

    ''' <summary>
    ''' Opens the device for overlapped reading and writing. True when open.
    ''' </summary>
    Public Function Open(ByVal objDeviceInfo As cDeviceInfo) As Boolean
        Const GENERIC_READ_WRITE As Integer = &HC0000000
        ClosePort()
        m_objDeviceInfo = objDeviceInfo
        Try
            m_objHandle = OpenHandle(objDeviceInfo.m_szDevicePath, GENERIC_READ_WRITE, NativeMethods.FILE_FLAG_OVERLAPPED)
            If m_objHandle.IsInvalid Then
                ClosePort()
            Else
                m_objStream = New IO.FileStream(m_objHandle, IO.FileAccess.ReadWrite, Math.Max(objDeviceInfo.m_iInputReportLength, 1), True)
                m_arrReadBuffer = New Byte(Math.Max(objDeviceInfo.m_iInputReportLength, 1) - 1) {}
            End If
        Catch ex As Exception
            Log("Open " & objDeviceInfo.m_szDevicePath & " Ex: " & ex.Message)
            ClosePort()
        End Try
        Return IsOpen
    End Function

    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return m_objStream IsNot Nothing
        End Get
    End Property

    Public Sub ClosePort()
        m_objPendingRead = Nothing
        If m_objStream IsNot Nothing Then
            Try
                m_objStream.Close()
            Catch ex As Exception
            End Try
            m_objStream = Nothing
        End If
        If m_objHandle IsNot Nothing Then
            m_objHandle.Dispose()
            m_objHandle = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Opens the last opened device again, after it was unplugged or a write failed.
    ''' </summary>
    Public Sub Reopen()
        If m_objDeviceInfo IsNot Nothing Then
            Open(m_objDeviceInfo)
        End If
    End Sub

    ''' <summary>
    ''' Drops the input reports the driver has queued.
    ''' </summary>
    Public Sub Flush()
        If m_objHandle IsNot Nothing AndAlso m_objHandle.IsInvalid = False Then
            Try
                NativeMethods.HidD_FlushQueue(m_objHandle.DangerousGetHandle)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Waits for one input report. A failed read closes the port and gives Nothing.
    ''' </summary>
    Private Function ReadReport() As InputReport
        If IsOpen = False Then
            Return Nothing
        End If
        Try
            Dim arrData(m_arrReadBuffer.Length - 1) As Byte
            Dim iRead As Integer = m_objStream.Read(arrData, 0, arrData.Length)
            If iRead > 0 Then
                ReDim Preserve arrData(iRead - 1)
                Return New InputReport(arrData)
            End If
        Catch ex As Exception
            Log("ReadReport Ex: " & ex.Message)
            ClosePort()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The data bytes (after the report id) of the next input report; Nothing when it can't read.
    ''' </summary>
    Public ReadOnly Property GetData() As Byte()
        Get
            Dim objReport As InputReport = ReadReport()
            If objReport Is Nothing Then
                Return Nothing
            End If
            Dim arrData(Math.Max(objReport.Data.Length - 1, 0) - 1) As Byte
            Array.Copy(objReport.Data, 1, arrData, 0, arrData.Length)
            Return arrData
        End Get
    End Property

    ''' <summary>
    ''' Waits for the next card swipe. eNOHandle when the port is not open, eReadError when the read
    ''' failed.
    ''' </summary>
    Public ReadOnly Property ReadHIDData() As cMSRData
        Get
            If IsOpen = False Then
                Return New cMSRData(enumError.eNOHandle)
            End If
            Dim objReport As InputReport = ReadReport()
            If objReport Is Nothing Then
                Return New cMSRData(enumError.eReadError)
            End If
            Return New cMSRData(objReport)
        End Get
    End Property

    ''' <summary>
    ''' True from BeginAsyncRead until GetReport hands the report over.
    ''' </summary>
    Public ReadOnly Property ReadOperationPending() As Boolean
        Get
            Return m_objPendingRead IsNot Nothing
        End Get
    End Property

    Public Sub BeginAsyncRead()
        If IsOpen AndAlso m_objPendingRead Is Nothing Then
            m_objPendingRead = m_objStream.BeginRead(m_arrReadBuffer, 0, m_arrReadBuffer.Length, Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' The report of a finished asynchronous read, or Nothing while it is still running. A failed
    ''' read closes the port and throws.
    ''' </summary>
    Public ReadOnly Property GetReport() As InputReport
        Get
            If m_objPendingRead Is Nothing OrElse m_objPendingRead.IsCompleted = False Then
                Return Nothing
            End If
            Dim objRead As IAsyncResult = m_objPendingRead
            m_objPendingRead = Nothing
            Try
                Dim iRead As Integer = m_objStream.EndRead(objRead)
                Dim arrData(iRead - 1) As Byte
                Array.Copy(m_arrReadBuffer, arrData, iRead)
                Return New InputReport(arrData)
            Catch ex As Exception
                ClosePort()
                Throw
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Sends the bytes as output reports: report id 0, then up to the report length less one bytes
    ''' each, zero padded. False when the port is closed or a write fails.
    ''' </summary>
    Public Function Write(ByVal arrData() As Byte, ByVal iOffset As Integer, ByVal iCount As Integer) As Boolean
        If IsOpen = False Then
            Return False
        End If
        Dim iReportLength As Integer = Math.Max(m_objDeviceInfo.m_iOutputReportLength, 2)
        Try
            Dim iPos As Integer = iOffset
            While iPos < iOffset + iCount
                Dim arrReport(iReportLength - 1) As Byte
                Dim iChunk As Integer = Math.Min(iReportLength - 1, iOffset + iCount - iPos)
                Array.Copy(arrData, iPos, arrReport, 1, iChunk)
                m_objStream.Write(arrReport, 0, arrReport.Length)
                iPos += iChunk
            End While
            Return True
        Catch ex As Exception
            Log("Write Ex: " & ex.Message)
            Return False
        End Try
    End Function

End Class
