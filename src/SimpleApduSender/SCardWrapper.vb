Namespace SimpleApduSender
    ''' <summary>
    ''' A PC/SC contactless reader over the WinSCard calls.
    ''' </summary>
    Public Class SCardWrapper

        Public Event onCardData(ByVal sender As Object, ByVal cardData As cACR120UReader.RFIDTag)

        Public Sub New(ByVal szAppPath As String)
        End Sub

        Public Sub New(ByVal eScope As SCardScopes, ByVal eShareMode As SCardShareModes, ByVal eProtocol As SCardProtocol)
        End Sub

        Public ReadOnly Property DetectReader() As String
            Get
                Return String.Empty
            End Get
        End Property

        Public Function Connect(ByVal szReader As String, ByVal bMonitor As Boolean) As Boolean
            Return False
        End Function

        Public Function Connect(ByVal bMonitor As Boolean, ByVal eScope As SCardScopes, ByVal eShareMode As SCardShareModes, ByVal eProtocol As SCardProtocol,
                                ByVal bTagAsHex As Boolean, ByVal iUSBPort As Integer, ByVal szAuthenticationKey As String, ByVal eKeyType As cExternalDevicesRec.eKeyType,
                                ByVal iKeyNumber As Integer, ByVal iReadBlockNumber As Integer, ByVal iReadStartPosition As Integer, ByVal iReadLength As Integer,
                                ByVal iReadSector As Integer) As cProximityReaders.cConnectResult
            Return New cProximityReaders.cConnectResult
        End Function

        Public ReadOnly Property TagPresent() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Function GetLastTag(ByVal szKey As String, ByVal szKeyType As String, ByVal iKeyNumber As Integer, ByVal iBlockNumber As Integer,
                                   ByVal iStartPosition As Integer, ByVal iLength As Integer, ByVal iBlockSize As Integer, ByVal bTagAsHex As Boolean) As cACR120UReader.RFIDTag
            Return New cACR120UReader.RFIDTag
        End Function

        Public Sub DisconnectReader()
        End Sub

        Public Sub Close()
        End Sub

    End Class
End Namespace
