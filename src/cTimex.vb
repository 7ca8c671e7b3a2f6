''' <summary>
''' A one-wire (Dallas key) adapter on the default port, read through the one-wire driver.
''' </summary>
Public Class cTimex

    Public Class cOpenPortResult
        Public m_bError As Boolean
        Public m_szError As String = String.Empty
        Public m_iPortNum As Integer
        Public m_iPortType As Integer
        Public m_szSerialNo As String = String.Empty
    End Class

    Public Class cReadPortResult
        Public m_bError As Boolean
        Public m_szError As String = String.Empty
        Public m_szReturn As String = String.Empty
        Public m_bDallasKeyOff As Boolean
    End Class

    Public Function OpenPort() As cOpenPortResult
        Return New cOpenPortResult
    End Function

    Public Function ReadPort() As cReadPortResult
        Return New cReadPortResult
    End Function

    Public Sub ClosePort()
    End Sub

End Class
