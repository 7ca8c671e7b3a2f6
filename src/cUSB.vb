''' <summary>
''' One USB HID device (mag swipe, scanner, Dallas key reader or rear display) found on a mapped
''' USB port and opened through CreateFile.
''' </summary>
Public Class cUSB

    Public Enum enumError
        eNoError = 0
        eNOHandle = 1
        eReadError = 2
    End Enum

    Public Class cDeviceInfo
        Public Enum eNumDeviceType
            eHIDMagSwipe = 0
            eHIDScanner = 1
            eHIDDallas = 2
            eRearDisplay = 3
        End Enum
        Public m_szDevicePath As String = String.Empty
        Public m_eDeviceType As eNumDeviceType
    End Class

    Public Class InputReport
        Public ReadOnly Property StringData() As String
            Get
                Return String.Empty
            End Get
        End Property
    End Class

    Public Class cMSRData
        Public m_eError As enumError = enumError.eNoError
        Public m_szTk1MDataStr As String = String.Empty
        Public m_szTk2MDataStr As String = String.Empty
        Public m_szTk3MDataStr As String = String.Empty
        Public TotalBytes As Integer
    End Class

    Public Sub New(ByVal szAppPath As String)
    End Sub

    Public Function GetDevicesList(ByVal szUSBPort As String, ByVal lPortNum As Integer, ByVal eDeviceType As cDeviceInfo.eNumDeviceType) As Collection
        Return New Collection
    End Function

    Public Function Open(ByVal objDeviceInfo As cDeviceInfo) As Boolean
        Return False
    End Function

    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Sub ClosePort()
    End Sub

    Public Sub Reopen()
    End Sub

    Public Sub Flush()
    End Sub

    Public ReadOnly Property GetData() As Byte()
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ReadHIDData() As cMSRData
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ReadOperationPending() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Sub BeginAsyncRead()
    End Sub

    Public ReadOnly Property GetReport() As InputReport
        Get
            Return Nothing
        End Get
    End Property

    Public Function Write(ByVal arrData() As Byte, ByVal iOffset As Integer, ByVal iCount As Integer) As Boolean
        Return False
    End Function

End Class
