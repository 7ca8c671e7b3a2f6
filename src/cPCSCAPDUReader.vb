' Wraps a PC/SC smart-card reader through SCardWrapper so callers can connect, poll for a
' proximity card and close it. ConnectToReader must run first, because it creates the wrapper that
' GetCardData and CloseReader rely on. Without that wrapper, GetCardData reads nothing. Card
' numbers read by polling are converted from hex to decimal text, while cards pushed by the
' wrapper's event are passed on raw.
Imports EposDatabase.SimpleApduSender

Public Class cPCSCAPDUReader

    Private WithEvents m_objDevice As SCardWrapper = Nothing

    Public Event onCardData(ByVal sender As Object, ByVal szCardData As String)

    ''' <summary>
    ''' Shared by every instance, so it holds the last successful read from whichever reader
    ''' produced it.
    ''' </summary>
    Private Shared m_objLastCardData As cProximityReaders.cGetCardDataResult = Nothing

    Private Sub dev_OnCard(ByVal sender As Object, ByVal cardData As cACR120UReader.RFIDTag) Handles m_objDevice.onCardData
        ' Passes the tag string on unchanged, without the hex-to-decimal step that GetCardData
        ' applies.
        RaiseEvent onCardData(sender, cardData.TagString)
    End Sub

#Region "Functions For Getting Card Detail - PUBLIC"

    Public Sub CloseReader()
        If Not m_objDevice Is Nothing Then
            Try
                m_objDevice.DisconnectReader()
            Catch ex As Exception

            End Try
            ' Cleared even when disconnecting throws, so the next ConnectToReader builds a fresh
            ' wrapper.
            m_objDevice = Nothing
        End If
    End Sub

    Public Function ConnectToReader(ByVal objExternalDeviceRec As cExternalDevicesRec) As cProximityReaders.cConnectResult
        Dim objConnectResult As New cProximityReaders.cConnectResult
        Try
            ' An existing wrapper is reused, so calling this again only re-detects and reconnects.
            If m_objDevice Is Nothing Then
                m_objDevice = New SCardWrapper(SCardScopes.System, SCardShareModes.Shared, SCardProtocol.Any)
            End If

            Dim szReader As String = m_objDevice.DetectReader
            ' An empty reader name means no reader was found.
            If szReader.Length > 0 Then
                If m_objDevice.Connect(szReader, True) = False Then
                    objConnectResult.m_bError = True
                    objConnectResult.m_szError = "Failed To Open Proximity Reader"
                Else
                    objConnectResult.m_bError = False
                    objConnectResult.m_szError = String.Empty
                End If
            Else
                objConnectResult.m_bError = True
                objConnectResult.m_szError = "No Readers Detected"
            End If
        Catch ex As Exception
            objConnectResult.m_bError = True
            objConnectResult.m_szError = "Failed To Open Proximity Reader: " & ex.Message
        End Try
        Return objConnectResult
    End Function

    Private Shared Function ConvertHexToNo(ByVal szHex As String) As String
        If Not szHex Is Nothing Then
            If szHex.Length > 2 Then
                ' Drops the first two characters and reads the rest as hex; for example "0x1A"
                ' gives "1A", which parses to 26 and returns "26".
                Dim st As String = Mid(szHex, 3)
                Dim hexValue As Integer
                Try
                    hexValue = Integer.Parse(st, Globalization.NumberStyles.HexNumber)
                Catch ex As Exception
                    hexValue = -1
                End Try
                ' A failed parse gives -1, and a zero or negative value also fails this test, so
                ' the input is returned unchanged.
                If hexValue > 0 Then
                    szHex = hexValue
                End If
                Return szHex
            Else
                Return szHex
            End If
        Else
            Return String.Empty
        End If
    End Function

    Public Function GetCardData(ByVal bBeepOnRead As Boolean) As cProximityReaders.cGetCardDataResult
        Dim objResult As New cProximityReaders.cGetCardDataResult
        If Not m_objDevice Is Nothing Then
            Dim objRFIDTag As cACR120UReader.RFIDTag
            Try
                If m_objDevice.TagPresent = True Then

                    objRFIDTag = m_objDevice.GetLastTag("45D92712E129", "A", 0, 4, 7, 10, 16, True)

                    ' Stores the decimal form under index 1; with no tag present it is set to
                    ' empty instead.
                    objResult(1) = ConvertHexToNo(objRFIDTag.TagString)
                Else
                    objResult(1) = String.Empty

                End If
            Catch ex As Exception
                objRFIDTag = Nothing
                objResult.m_bError = True
                objResult.m_szError = ex.Message
            End Try
        End If

        If objResult.m_bError = False Then
            ' Only results without an error replace the cached last read.
            m_objLastCardData = objResult
        End If
        Return objResult
    End Function

#End Region

End Class
