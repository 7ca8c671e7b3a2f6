' Reads card tags from a serial swipe or proximity reader through one shared port object.
' ConnectToReader builds the port on first use, lets the device record configure it, and opens it.
' GetCardData then drains every waiting byte into one buffer, and DecodeData works out the frame
' format from its first byte, cuts out the tag bytes and stores the tag text. Flush throws away
' pending input, and CloseReader disposes the port and clears the field. Because all state is
' shared, only one reader is served at a time, and the hex flag and log path come from the most
' recent connect.
Imports System.IO.Ports
Imports System.Threading
Public Class cSerialReader
    ''' <summary>
    ''' Stays Nothing until ConnectToReader runs. CloseReader sets it back to Nothing, so the next
    ''' connect builds a new port.
    ''' </summary>
    Private Shared m_objSerialPort As cSerialPortEx = Nothing
    Private Shared m_szAppPath As String = String.Empty
    ''' <summary>
    ''' When True, every decoded tag is kept as raw text, and the hex-to-decimal step for J2 and ROM
    ''' frames is skipped.
    ''' </summary>
    Private Shared m_bTagAsHex As Boolean = False

    Public Shared Function ConnectToReader(ByVal szAppPath As String, ByVal objExternalDeviceRec As cExternalDevicesRec) As cProximityReaders.cConnectResult
        Dim objRet As New cProximityReaders.cConnectResult
        m_szAppPath = szAppPath
        m_bTagAsHex = objExternalDeviceRec.m_bCardTagAsHex

        objRet.m_szError = String.Empty
        objRet.m_szFirmWareVer = String.Empty
        objRet.m_szDLLVersion = String.Empty


        ' An existing port is reused, but InitSerialPort below still reconfigures it on each
        ' connect.
        If m_objSerialPort Is Nothing Then
            m_objSerialPort = New cSerialPortEx("cSerialReader.ConnectToReader", szAppPath)
        End If

        Call objExternalDeviceRec.InitSerialPort(m_objSerialPort)

        Try
            ' If Open throws, the message is copied into the result and the port object stays
            ' assigned, so a later connect retries on the same object.
            m_objSerialPort.Open()
        Catch ex As Exception
            objRet.m_szError = ex.Message
            objRet.m_bError = True
        End Try

        Return objRet
    End Function

    Private Shared Sub DecodeData(ByRef objRet As cProximityReaders.cGetCardDataResult)
        ' NOTE. THIS IS NOT GENERIC!!! THIS IS FOR SWIPE READER IN OUR DOOR CONTROLLERS
        ' Its   STX + Version Type (1) + CardCode + BiometricQuality + CRC Error Format + DigitalReadOutFormat (0=None) + Biometric Template or ROM if provided  + ETX + CheckSum
        If objRet IsNot Nothing AndAlso objRet.m_arrBytes IsNot Nothing Then
            Dim eType As eReaderType = eReaderType.eUnknown
            Dim nStartPoint As Integer = -1
            Dim nEndPoint As Integer = -1

            ' Frames of three bytes or fewer are not classified, so they fall through to the
            ' whole-buffer conversion further down.
            If objRet.m_arrBytes.Length > 3 Then
                Dim szStr As String = String.Empty
                For Each byt In objRet.m_arrBytes
                    If szStr.Length > 0 Then
                        szStr &= " "
                    End If
                    ' Hex gives "A" for 10, and padding turns it into "0A", so the log line reads
                    ' like "01 73 30 ...".
                    szStr &= Hex(byt).PadLeft(2, "0"c)
                Next
                cLog.Log(m_szAppPath, cLog.eLogType.eProximityReader, "Got Serial Prox Data: " & szStr)
                Select Case objRet.m_arrBytes(0)
                    Case 1
                        'Suprema J2
                        ''I can see data coming through now the format is 
                        '' Byte 0 =01 Identifyer 
                        '' Byte 1-5 s01A0 STX Value of J2
                        '' Byte 6 = 02 this is ETX 
                        '' Byte 7-xxx uuid
                        '' then EtX
                        '' then Checksum a =0

                        ' 01 
                        ' - 73 30 31 41 30 
                        '02 
                        ' - 4D 32 3A 39 30 36 35 30 36 31 
                        '03 
                        '-  62

                        If objRet.m_arrBytes.Length >= 8 Then
                            ' This is the index of the ETX that sits just before the checksum
                            ' byte. For the 19-byte sample in the comment above, ETX is at index
                            ' 17 and the checksum at 18.
                            Dim nEndCommandOffset As Integer = objRet.m_arrBytes.Length - 2
                            ' If this header does not match, no error is set and eType stays
                            ' unknown, so the whole raw frame becomes the tag.
                            If objRet.m_arrBytes(1) = 115 AndAlso objRet.m_arrBytes(2) = 48 AndAlso objRet.m_arrBytes(3) = 49 AndAlso objRet.m_arrBytes(4) = 65 AndAlso objRet.m_arrBytes(5) = 48 AndAlso objRet.m_arrBytes(6) = 2 AndAlso objRet.m_arrBytes(7) = 77 AndAlso objRet.m_arrBytes(nEndCommandOffset) = 3 Then
                                Dim nCheckSum As Integer = objRet.m_arrBytes(objRet.m_arrBytes.Length - 1)
                                ' The upper bound is Length-2, so the array holds every byte
                                ' except the trailing checksum, ETX included. For a 19-byte frame
                                ' that is indices 0 to 17.
                                Dim arrBytes(objRet.m_arrBytes.Length - 2) As Byte
                                Array.Copy(objRet.m_arrBytes, 0, arrBytes, 0, arrBytes.Length)
                                Dim nComputedCheckSum As Integer = cUtilities.CalcBCC(arrBytes)
                                ' Setting bit 5 means a computed BCC of 0x42 is compared as 0x62,
                                ' and the received checksum must match that value.
                                nComputedCheckSum = nComputedCheckSum Or 32
                                If nCheckSum = nComputedCheckSum Then
                                    eType = eReaderType.eJ2
                                    ' The tag runs from index 10 up to the byte before the ETX. In
                                    ' the 19-byte sample that is indices 10 to 16, seven bytes.
                                    nStartPoint = 10
                                    nEndPoint = objRet.m_arrBytes.Length - 3
                                Else
                                    objRet.m_bError = True
                                    objRet.m_szError = "Invalid Checksum"
                                    ' With m_bError set, the assignment step below is skipped, so
                                    ' no tag is stored for a bad checksum.
                                    cLog.Log(m_szAppPath, cLog.eLogType.eProximityReader, "CheckSum Error " & CStr(nCheckSum) & "<>" & CStr(nComputedCheckSum))
                                End If
                            End If
                        End If

                    Case 2
                        ' this goes for both ROM and TR
                        'End +  Byte 10 = 0D
                        'Byte 9 = 03
                        'Byte 1 = 25   (%)
                        'Byte xxC = 0E (?)
                        If objRet.m_arrBytes(objRet.m_arrBytes.Length - 2) = 3 Then
                            ' Must have an ETX char on the end
                            If objRet.m_arrBytes(1) = 37 AndAlso objRet.m_arrBytes(objRet.m_arrBytes.Length - 3) = 63 Then
                                ' this is RomID
                                eType = eReaderType.eSaltoROM14
                                ' For a 12-byte frame the tag is indices 2 to 8. This leaves out
                                ' the lead byte, the 37 marker, the 63 marker, the ETX and the
                                ' final byte.
                                nStartPoint = 2
                                nEndPoint = objRet.m_arrBytes.Length - 4
                            End If
                            If eType = eReaderType.eUnknown Then
                                ' Then try Track data
                                eType = eReaderType.eSaltoTrackData
                                ' This runs only when the ROM markers were not found. It keeps
                                ' every byte between the lead byte and the ETX. If the ETX test
                                ' above fails, no type is chosen and the whole frame is used.
                                nStartPoint = 1
                                nEndPoint = objRet.m_arrBytes.Length - 3
                            End If
                        End If

                    Case Else
                        ' For a 10-byte frame the tag is indices 1 to 8.
                        eType = eReaderType.eSerialStandard
                        nStartPoint = 1 ' Byte 0 appears to be the initial byte on next cards swiped ?? (  Have seen this when J2 reader is used to read a MIFare Tag)
                        nEndPoint = objRet.m_arrBytes.Length - 2 ' Last Card appears to be a Carriage Return (Basic Reader monitoring tool show CR on new line). If we dont strip this off, then we have invalid lock events 
                End Select
            End If

            If objRet.m_bError = False Then
                If nStartPoint >= 0 And nEndPoint >= 0 Then
                    Dim arrNewBytes() As Byte = Nothing
                    Dim szTag As String
                    ' Copies only the chosen range, growing the array by one byte per step. If the
                    ' end comes before the start (a 4-byte ROM frame gives start 2 and end 0), the
                    ' array stays Nothing and the tag is an empty string.
                    For n = 0 To objRet.m_arrBytes.Length - 1
                        If n >= nStartPoint AndAlso n <= nEndPoint Then
                            Dim nOffset As Integer
                            If arrNewBytes Is Nothing Then
                                nOffset = 0
                            Else
                                nOffset = arrNewBytes.Length
                            End If
                            ReDim Preserve arrNewBytes(nOffset)
                            arrNewBytes(nOffset) = objRet.m_arrBytes(n)
                        End If
                    Next

                    ' Code page 858 maps each byte to one character, so the logged length equals
                    ' the number of tag bytes.
                    szTag = ConvertByteArrayToString(arrNewBytes)

                    cLog.Log(m_szAppPath, cLog.eLogType.eProximityReader, "Got Serial Prox Data Len " & szTag.Length & " Data: " & szTag)

                    If m_bTagAsHex Then
                        ' The hex flag overrides the per-type conversion for every reader type.
                        objRet(1) = szTag
                    Else
                        Select Case eType
                            Case eReaderType.eSaltoROM14
                                'Convert to Decimal
                                objRet(1) = HexToDecimal(szTag)
                            Case eReaderType.eJ2
                                'Convert to Decimal
                                objRet(1) = HexToDecimal(szTag)
                            Case Else
                                objRet(1) = szTag
                        End Select
                    End If
                Else
                    ' Reached when no reader type matched, so the tag includes the framing bytes.
                    objRet(1) = ConvertByteArrayToString(objRet.m_arrBytes)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads and discards input until BytesToRead reports zero or throws (-1). Read errors are
    ''' ignored, and the loop stops only through those BytesToRead checks.
    ''' </summary>
    Public Shared Sub Flush()
        Dim nNumBytesToRead As Integer
        Dim arrBytes() As Byte = Nothing
        If m_objSerialPort IsNot Nothing AndAlso m_objSerialPort.IsOpen Then
            Try
                nNumBytesToRead = m_objSerialPort.BytesToRead
            Catch ex As Exception
                nNumBytesToRead = -1
            End Try
            If nNumBytesToRead > 0 Then
                Do While nNumBytesToRead > 0
                    ReDim arrBytes(nNumBytesToRead - 1)
                    Try
                        m_objSerialPort.Read(arrBytes, 0, arrBytes.Length)
                    Catch ex As Exception

                    End Try
                    Try
                        nNumBytesToRead = m_objSerialPort.BytesToRead
                    Catch ex As Exception
                        nNumBytesToRead = -1
                    End Try
                Loop
            End If
        End If
    End Sub

    ''' <summary>
    ''' Parses the text as hex by adding the &amp;H prefix, for example "1A" gives "26". If parsing
    ''' fails, the input is returned unchanged.
    ''' </summary>
    Friend Shared Function HexToDecimal(ByVal szStr As String) As String
        Dim szRet As String = szStr
        Try
            Dim nValue As Long
            nValue = CLng("&H" & szStr)
            szRet = CStr(nValue)
        Catch ex As Exception

        End Try
        Return szRet
    End Function

    ''' <summary>
    ''' Nothing gives String.Empty instead of an exception.
    ''' </summary>
    Private Shared Function ConvertByteArrayToString(ByVal b() As Byte) As String
        If b IsNot Nothing Then
            Return System.Text.Encoding.GetEncoding(858).GetString(b, 0, b.Length)
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Reads in rounds while bytes are waiting. After each successful read it sleeps 60 ms so the
    ''' rest of a frame can arrive, which joins a frame split across reads into one buffer. If
    ''' nothing is waiting, it returns with no error and no bytes.
    ''' </summary>
    Public Shared Function GetCardData(ByVal bBeepOnRead As Boolean) As cProximityReaders.cGetCardDataResult
        Dim objRet As New cProximityReaders.cGetCardDataResult
        Dim nNumBytesToRead As Integer
        Dim nBytesRead As Integer
        objRet.m_szError = String.Empty
        objRet.m_bError = False
        If m_objSerialPort IsNot Nothing Then
            If m_objSerialPort.IsOpen Then
                Try
                    nNumBytesToRead = m_objSerialPort.BytesToRead
                Catch ex As Exception
                    nNumBytesToRead = -1
                End Try
                If nNumBytesToRead > 0 Then
                    ' we have a full string of card data
                    Dim arrCardBytes() As Byte = Nothing

                    Do While nNumBytesToRead > 0
                        Dim arrBytes(nNumBytesToRead - 1) As Byte

                        Try
                            nBytesRead = m_objSerialPort.Read(arrBytes, 0, arrBytes.Length)
                        Catch ex As Exception
                            nBytesRead = 0
                        End Try
                        If nBytesRead > 0 Then
                            If nBytesRead < arrBytes.Length Then
                                ' Trims the buffer to the bytes actually read, so unfilled zero
                                ' bytes are not appended.
                                ReDim Preserve arrBytes(nBytesRead - 1)
                            End If
                            cUtilities.AddToArray(arrBytes, objRet.m_arrBytes)

                            Thread.Sleep(60)
                        End If
                        Try
                            nNumBytesToRead = m_objSerialPort.BytesToRead
                        Catch ex As Exception
                            nNumBytesToRead = -1
                        End Try
                        If nNumBytesToRead > 0 Then
                            'and try again
                            Thread.Sleep(1)
                        End If
                    Loop

                    ' DecodeData runs only if at least one round returned data.
                    If objRet.m_arrBytes IsNot Nothing AndAlso objRet.m_arrBytes.Length > 0 Then
                        Call DecodeData(objRet)
                    End If
                End If
            Else
                'Port Not Open
                objRet.m_szError = "Port Not Open"
                objRet.m_bError = True
            End If
        Else
            ' NOT Connected
            objRet.m_szError = "Port Not Open"
            objRet.m_bError = True
        End If

        Return objRet
    End Function

    ''' <summary>
    ''' Errors from Close and Dispose are ignored, so the field is always cleared and a later
    ''' ConnectToReader starts with a new port.
    ''' </summary>
    Public Shared Sub CloseReader()

        If m_objSerialPort IsNot Nothing Then
            Try
                m_objSerialPort.Close()
            Catch ex As Exception

            End Try
            Try
                m_objSerialPort.Dispose()
            Catch ex As Exception

            End Try
            m_objSerialPort = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Set only inside DecodeData, where it chooses which tag range applies and whether the tag is
    ''' converted to decimal.
    ''' </summary>
    Private Enum eReaderType As Integer
        eUnknown = 0
        eSaltoROM14 = 1
        eSaltoTrackData = 2
        eSerialStandard = 3
        eJ2 = 4
    End Enum

End Class
