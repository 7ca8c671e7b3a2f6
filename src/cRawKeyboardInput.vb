''' <summary>
''' Reads keyboard-wedge devices (such as proximity readers) through Windows raw input, keeping
''' their keystrokes apart from the real keyboard by the device's vendor and product ids.
''' </summary>
Public Class cRawKeyboardInput

    Public Class KeyBufferEventArgs
        Inherits EventArgs
        Public ReadOnly Property DeviceType() As cKeyboardWedge.ReaderTypes
            Get
                Return cKeyboardWedge.ReaderTypes.eUnknown
            End Get
        End Property
        Public ReadOnly Property Track1() As String
            Get
                Return String.Empty
            End Get
        End Property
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

    Public Event OnBuffer(ByVal sender As Object, ByVal e As KeyBufferEventArgs)

    Public m_IsKeyDown As Boolean

    Public Sub AddFilter(ByVal szVID As String, ByVal szPID As String, ByVal eDeviceType As cKeyboardWedge.ReaderTypes, ByVal szTerminator As String, ByVal bRemoveTerminator As Boolean, ByVal eLogType As cLog.eLogType, ByVal bAsHex As Boolean)
    End Sub

    Public Sub RemoveFilter(ByVal szVID As String, ByVal szPID As String)
    End Sub

    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Function Open(ByVal hWnd As IntPtr, ByVal szInstanceGUID As String, ByVal szAppPath As String) As Boolean
        Return False
    End Function

    Public Sub Close()
    End Sub

    Public Function ProcessMessage(ByRef m As System.Windows.Forms.Message) As Boolean
        Return False
    End Function

End Class
