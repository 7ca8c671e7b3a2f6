Imports System.Text

Public Class cZonalMagReader
    ''' <summary>
    ''' Prefix for the DLL path and for the log. It is joined directly to "i71dll.dll", so it must
    ''' end with a path separator to name a file in that folder.
    ''' </summary>
    Private m_szAppPath As String = String.Empty

    Public Sub Close()
    End Sub

    ''' <summary>
    ''' Reports readiness: the DLL must exist, the OS must not be 64-bit, and a trial native read
    ''' must not throw. The trial's return value is ignored, and szError is set only on failure.
    ''' </summary>
    Public Function OpenReader(ByRef szError As String) As Boolean
        Dim bRet As Boolean = False
        Dim szDllFile As String = m_szAppPath & "i71dll.dll"
        If cUtilities.FileExists(szDllFile) Then
            If cLicenceInfo.Is64BitOperatingSystem() Then
                szError = "Not Valid For 64Bit Operating System"
            Else
                ' VB upper bounds give 4 flag bytes and two data buffers of 722 bytes, the same
                ' sizes ReadTracks passes.
                Dim arrFlags(3) As Byte
                Dim arrData1(721) As Byte
                Dim arrData2(721) As Byte
                Try
                    NativeMethods.readSwipeIfAvailable(arrFlags, arrData1, arrData2)
                    bRet = True
                Catch ex As Exception
                    szError = ex.Message
                End Try
            End If
        Else
            szError = szDllFile & " Not Found"
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Polls the reader once. A nonzero native return means tracks 1 and 2 are decoded; otherwise
    ''' all three strings stay empty.
    ''' </summary>
    Public Function ReadTracks() As cTrackResult
        Dim objRet As cTrackResult = New cTrackResult
        Dim arrFlags(3) As Byte
        Dim arrData1(721) As Byte
        Dim arrData2(721) As Byte
        objRet.m_arrTrackData(0) = String.Empty
        objRet.m_arrTrackData(1) = String.Empty
        objRet.m_arrTrackData(2) = String.Empty
        Dim iRet As Integer
        Try
            iRet = NativeMethods.readSwipeIfAvailable(arrFlags, arrData1, arrData2)
        Catch ex As Exception
            ' A failing native call is treated like a zero return, leaving every track empty.
            iRet = 0
        End Try
        If iRet <> 0 Then
            cLog.Log(m_szAppPath, cLog.eLogType.ei700, "iRet = " & CStr(iRet))
            Dim objDecoder As MsrDataDecoder
            If arrFlags IsNot Nothing AndAlso arrFlags.Length > 0 Then
                Dim szFlags As String = cUtilities.ConvertByteArrayToString(arrFlags, cUtilities.EncodingFormat.eAscII)
                cLog.Log(m_szAppPath, cLog.eLogType.ei700, "Flags = " & szFlags)
            End If
            If arrData1 IsNot Nothing AndAlso arrData1.Length > 0 Then
                Dim szData1 As String = cUtilities.ConvertByteArrayToString(arrData1, cUtilities.EncodingFormat.eAscII)
                cLog.Log(m_szAppPath, cLog.eLogType.ei700, "Data1 Length = " & CStr(szData1.Length))
            End If
            If arrData2 IsNot Nothing AndAlso arrData2.Length > 0 Then
                Dim szData2 As String = cUtilities.ConvertByteArrayToString(arrData2, cUtilities.EncodingFormat.eAscII)
                cLog.Log(m_szAppPath, cLog.eLogType.ei700, "Data2 Length = " & CStr(szData2.Length))
            End If
            objDecoder = New MsrDataDecoder
            ' With this set, the LRC character after the end sentinel is neither read nor checked,
            ' so a track is accepted on parity alone.
            objDecoder.m_bIgnoreChecksum = True
            objRet.m_arrTrackData(0) = objDecoder.DecodeTrack1(arrData1)
            objRet.m_arrTrackData(1) = objDecoder.DecodeTrack2(arrData2)
            ' Track 3 is never decoded.
            objRet.m_arrTrackData(2) = String.Empty
        End If
        Return objRet
    End Function

    Public Sub New(ByVal szAppPath As String)
        m_szAppPath = szAppPath
    End Sub

    ''' <summary>
    ''' Decodes a track from a buffer of ASCII '0' (48) and '1' (49) characters, one per bit.
    ''' m_nextBit is a cursor shared by all methods, and DecodeTrack1 and DecodeTrack2 each reset it
    ''' before decoding.
    ''' </summary>
    Public Class MsrDataDecoder
        Public m_bIgnoreChecksum As Boolean
        Private Const END_SENTINAL As Char = "?"c
        Private m_misReadTrack1 As Boolean
        Private m_misReadTrack2 As Boolean
        Private m_nextBit As Integer
        Private m_source() As Byte
        Private Const NULLCHAR As Byte = 0
        Private Const TRACK_SEPERATOR As Char = ";"c
        Private Const TRACK1_ACSII_OFFSET As Byte = 32
        Private Const TRACK1_DATA_BITS_PER_BYTE As Integer = 6
        Private Const TRACK1_START_SENTINEL As Char = "%"c
        Private Const TRACK1SIZE As Integer = 90
        Private Const TRACK2_ACSII_OFFSET As Byte = 48
        Private Const TRACK2_DATA_BITS_PER_BYTE As Integer = 4
        Private Const TRACK2_START_SENTINEL As Char = ";"c
        Private Const TRACK2SIZE As Integer = 40

        ''' <summary>
        ''' Odd parity: the parity bit is added to the ones counted in the data bits, and the
        ''' character is a misread when the total is even. oneCount is ByVal, so the caller's count
        ''' is unchanged.
        ''' </summary>
        Private Sub CheckParityBit(ByRef misRead As Boolean, ByVal oneCount As Integer)
            If NextBitOK(misRead) Then
                If m_source(m_nextBit) = 49 Then
                    oneCount += 1
                End If
                m_nextBit += 1
                misRead = Not IsOdd(oneCount)
            End If
        End Sub

        ''' <summary>
        ''' Track 1 uses 6 data bits plus parity, with offset 32. On success the "%" and "?"
        ''' sentinels are stripped, so "%B123?" gives "B123"; a misread gives an empty string.
        ''' </summary>
        Friend Function DecodeTrack1(ByVal source() As Byte) As String
            m_source = source
            m_nextBit = 0
            Dim szTrack As String = ""
            m_misReadTrack1 = False
            ExtractTrack(szTrack, m_misReadTrack1, TRACK1_START_SENTINEL, TRACK1_DATA_BITS_PER_BYTE, TRACK1_ACSII_OFFSET)
            If Not m_misReadTrack1 Then
                If szTrack IsNot Nothing AndAlso szTrack.Length > 0 Then
                    If szTrack.StartsWith("%") Then
                        szTrack = Mid(szTrack, 2)
                    End If
                    If szTrack.EndsWith("?") Then
                        szTrack = Mid(szTrack, 1, szTrack.Length - 1)
                    End If
                End If
            Else
                szTrack = String.Empty
            End If
            Return szTrack
        End Function

        Friend Shared Function StringToByteArray(ByVal source As String) As Byte()
            Return New UTF8Encoding().GetBytes(source)
        End Function

        ''' <summary>
        ''' Track 2 uses 4 data bits plus parity, with offset 48, so bits "1000" then parity "0"
        ''' give value 1 and the character "1". On success the ";" and "?" sentinels are stripped.
        ''' </summary>
        Friend Function DecodeTrack2(ByVal source() As Byte) As String
            m_source = source
            m_nextBit = 0
            Dim szTrack As String = ""
            m_misReadTrack2 = False
            ExtractTrack(szTrack, m_misReadTrack2, TRACK2_START_SENTINEL, TRACK2_DATA_BITS_PER_BYTE, TRACK2_ACSII_OFFSET)
            If Not m_misReadTrack2 Then
                If szTrack IsNot Nothing AndAlso szTrack.Length > 0 Then
                    If szTrack.StartsWith(";") Then
                        szTrack = Mid(szTrack, 2)
                    End If
                    If szTrack.EndsWith("?") Then
                        szTrack = Mid(szTrack, 1, szTrack.Length - 1)
                    End If
                End If
            Else
                szTrack = String.Empty
            End If
            Return szTrack
        End Function

        ''' <summary>
        ''' Reads bits least significant first, so "101000" with 6 bits gives 1 + 4 = 5, then
        ''' consumes the parity bit. Running out of bits, or meeting a character other than '0' or
        ''' '1', sets misRead.
        ''' </summary>
        Private Function ExtractByte(ByRef misRead As Boolean, ByVal databitsPerByte As Integer) As Byte
            Dim bRet As Byte = 0
            Dim iOneCount As Integer = 0
            Dim iBit As Integer = 0
            Do While NextBitOK(misRead) AndAlso iBit < databitsPerByte
                If m_source(m_nextBit) = 49 Then
                    iOneCount += 1
                    bRet = CByte(bRet Or (1 << iBit))
                End If
                m_nextBit += 1
                iBit += 1
            Loop
            CheckParityBit(misRead, iOneCount)
            Return bRet
        End Function

        Private Function ExtractChar(ByRef misRead As Boolean, ByRef LRChecksum As Byte, ByVal dataBitsPerByte As Integer, ByVal asciiOffset As Byte) As Char
            Dim bChar As Byte = 0
            bChar = ExtractByte(misRead, dataBitsPerByte)
            ' The checksum XORs raw values, before the ASCII offset is added.
            LRChecksum = LRChecksum Xor bChar
            bChar = CByte(bChar + asciiOffset)
            Return Chr(bChar)
        End Function

        Private Sub ExtractTrack(ByRef destination As String, ByRef misRead As Boolean, ByVal startSentinel As Char, ByVal dataBitsPerByte As Integer, ByVal asciiOffset As Byte)
            Dim bLRChecksum As Byte = 0
            Dim sbTrack As New StringBuilder()
            If FindStartSentinel(startSentinel, misRead, bLRChecksum, dataBitsPerByte, asciiOffset) Then
                ' cChar starts as Chr(0), so the loop runs at least once and stops after appending
                ' "?" or on a misread. The sentinel is appended by hand because FindStartSentinel
                ' consumed it without storing it.
                Dim [cChar] As Char = Nothing
                sbTrack.Append(startSentinel)
                Do While Not misRead AndAlso [cChar] <> "?"
                    [cChar] = ExtractChar(misRead, bLRChecksum, dataBitsPerByte, asciiOffset)
                    sbTrack.Append([cChar])
                Loop
                ' When checksum checking is on, the next character is the LRC and must equal the
                ' XOR of all values from the start sentinel through "?".
                If Not m_bIgnoreChecksum AndAlso Not misRead Then
                    Dim bCheck As Byte = ExtractByte(misRead, dataBitsPerByte)
                    misRead = misRead OrElse Not (bLRChecksum = bCheck)
                End If
            End If
            ' On a misread, destination keeps its incoming value, which both callers set to "".
            If Not misRead Then
                destination = sbTrack.ToString()
            End If
        End Sub

        ''' <summary>
        ''' Slides through the buffer one bit at a time, trying to read a character at each position
        ''' until one decodes to the start sentinel. misRead and the checksum are reset on each try,
        ''' so the checksum starts with the sentinel's value. Scanning stops at a byte of 59 (the
        ''' code of ";"), a byte of 0, or the end of the buffer.
        ''' </summary>
        Private Function FindStartSentinel(ByVal startSentinel As Char, ByRef misRead As Boolean, ByRef LRChecksum As Byte, ByVal dataBitsPerByte As Integer, ByVal asciiOffset As Byte) As Boolean
            Dim bFound As Boolean = False
            Dim [cChar] As Char = Nothing
            Do While m_nextBit < m_source.Length AndAlso m_source(m_nextBit) <> 59 AndAlso m_source(m_nextBit) <> NULLCHAR AndAlso Not bFound
                misRead = False
                LRChecksum = 0
                Dim iStartBit As Integer = m_nextBit
                [cChar] = ExtractChar(misRead, LRChecksum, dataBitsPerByte, asciiOffset)
                If Not misRead AndAlso [cChar] = startSentinel Then
                    bFound = True
                Else
                    ' On failure the cursor returns to one bit past where this try began, not to
                    ' the end of the bits it read.
                    m_nextBit = iStartBit + 1
                End If
            Loop
            Return bFound
        End Function

        Private Function IsOdd(ByVal count As Integer) As Boolean
            Return (count And 1) = 1
        End Function

        ''' <summary>
        ''' Marks a misread when the cursor is past the end or the current byte is neither '0' nor
        ''' '1'. An earlier misread is kept.
        ''' </summary>
        Private Function NextBitOK(ByRef misRead As Boolean) As Boolean
            If m_nextBit < m_source.Length Then
                misRead = misRead OrElse (m_source(m_nextBit) <> 48 AndAlso Not (m_source(m_nextBit) = 49))
            Else
                misRead = True
            End If
            Return Not misRead
        End Function
    End Class

    ''' <summary>
    ''' Holds three track strings, none of them Nothing after construction; HasData is True when any
    ''' of them is non-empty.
    ''' </summary>
    Public Class cTrackResult
        Public m_arrTrackData(2) As String
        Public Sub New()
            m_arrTrackData(0) = String.Empty
            m_arrTrackData(1) = String.Empty
            m_arrTrackData(2) = String.Empty
        End Sub
        Public ReadOnly Property HasData() As Boolean
            Get
                For i As Integer = 0 To 2
                    If m_arrTrackData(i) IsNot Nothing AndAlso m_arrTrackData(i).Length > 0 Then
                        Return True
                    End If
                Next
                Return False
            End Get
        End Property
    End Class
End Class
