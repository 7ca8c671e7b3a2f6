' Reads magnetic card track data from a device opened through CreateFile and queried with
' DeviceIoControl. OpenReader obtains the handle that ReadTracks and Close rely on, and ReadTracks
' returns an empty result unless that handle is positive. ReadTracks passes a 118-byte buffer that
' serves as both input and output. cTrackResult.Decode then splits the returned bytes into
' per-track status codes and character strings.
Imports System.Runtime.InteropServices


Public Class cSharpX500MagReader
    Public Const FILE_ATTRIBUTE_NORMAL As Short = &H80S
    Public Const INVALID_HANDLE_VALUE As Integer = -1
    Public Const GENERIC_READ As Long = &H80000000
    Public Const GENERIC_WRITE As Integer = &H40000000
    Public Const CREATE_NEW As Integer = 1
    Public Const CREATE_ALWAYS As Integer = 2
    Public Const OPEN_EXISTING As Integer = 3
    Public Const FILE_SHARE_READ As Integer = &H1
    Public Const FILE_SHARE_WRITE As Integer = &H2
    Private m_CurrentHandle As IntPtr
    Private m_iTracksToRead As Integer = 3
    ''' <summary>
    ''' Builds an I/O control code the way the Windows CTL_CODE macro does: device type from bit 16
    ''' up, access at bit 14, function at bit 2 and method in the low bits. The calls here pass 34,
    ''' &amp;H800, 0 and 0, giving 34 × 65536 Or &amp;H800 × 4 = &amp;H220000 Or &amp;H2000 =
    ''' &amp;H222000.
    ''' </summary>
    Private Function CTL_CODE(ByVal lngDevFileSys As Long, ByVal lngFunction As Long, ByVal lngMethod As Long, ByVal lngAccess As Long) As Long
        Dim l As Long
        l = (lngDevFileSys * 2 ^ 16) Or (lngAccess * 2 ^ 14) Or (lngFunction * 2 ^ 2) Or lngMethod
        CTL_CODE = l
    End Function
    ''' <summary>
    ''' szError is changed from Nothing to empty and filled only when CreateFile throws, so a failed
    ''' open that returns a bad handle leaves it empty.
    ''' </summary>
    Public Function OpenReader(ByVal iTracksToRead As Integer, ByRef szError As String) As Boolean
        m_iTracksToRead = iTracksToRead
        If (szError Is Nothing) Then
            szError = String.Empty
        End If

        Try
            m_CurrentHandle = NativeMethods.CreateFile("\\.\POSIO_2K", (GENERIC_READ Or GENERIC_WRITE), OPEN_EXISTING, IntPtr.Zero, OPEN_EXISTING, FILE_ATTRIBUTE_NORMAL, IntPtr.Zero)
        Catch ex As Exception
            szError = ex.Message
            m_CurrentHandle = -1
        End Try
        ' A handle of 0 or below, including INVALID_HANDLE_VALUE (-1), counts as failure and
        ' triggers Close.
        If m_CurrentHandle.ToInt64 > 0 Then
            OpenReader = True
        Else
            Me.Close()
            OpenReader = False
        End If
    End Function
    Private Sub InitTracksToRead()
        Dim dwIOControlCode As Integer
        Dim lMode As Long = 0
        Dim lAdd As Long = 0
        Dim lngofs As Long = 34
        Dim bytesread As Integer
        Dim bTrackData(6) As Byte

        bTrackData(0) = 4
        bTrackData(1) = 5
        bTrackData(2) = 31
        bTrackData(3) = 11
        bTrackData(4) = 15
        bTrackData(5) = 11
        bTrackData(6) = 15

        ' The same unmanaged block is used as both the input and the output buffer for
        ' DeviceIoControl, and its contents are not copied back afterwards.
        Dim tgtptr As IntPtr = Marshal.AllocHGlobal(bTrackData.Length)  ' Allocate space
        Marshal.Copy(bTrackData, 0, tgtptr, bTrackData.Length)
        dwIOControlCode = CTL_CODE(lngofs, &H800, lMode, lAdd)


        Try
            ' ------------------------------------------
            ' Set tracks to read
            ' ------------------------------------------
            NativeMethods.DeviceIoControl(m_CurrentHandle, dwIOControlCode, tgtptr, bTrackData.Length, tgtptr, bTrackData.Length, bytesread, 0)

        Catch ex As Exception

        End Try
        Marshal.FreeHGlobal(tgtptr)
    End Sub
    Public Function ReadTracks() As cTrackResult
        Dim dwIOControlCode As Integer
        Dim lMode As Long = 0
        Dim lAdd As Long = 0
        Dim lngofs As Long = 34
        Dim lpInBuffer As IntPtr = IntPtr.Zero
        Dim pOutBuffer As IntPtr = IntPtr.Zero

        Dim iCount As Integer
        Dim iRes As Integer = 0
        Dim bRes As Boolean
        Dim TrackResult As New cTrackResult

        If m_CurrentHandle.ToInt64 > 0 Then
            ' This is trail and error
            lMode = 0
            lAdd = 0

            Dim lReadLen As Integer = 118
            lngofs = 34

            ' Only the first byte is set before the call; the rest start as zeros and are replaced
            ' by the device's reply when the call succeeds.
            Dim bTrackData(lReadLen - 1) As Byte
            bTrackData(0) = 2

            Dim tgtptr As IntPtr = Marshal.AllocHGlobal(bTrackData.Length)  ' Allocate space
            Marshal.Copy(bTrackData, 0, tgtptr, bTrackData.Length)
            dwIOControlCode = CTL_CODE(lngofs, &H800, lMode, lAdd)


            If iRes = 0 Then
                Try

                    bRes = NativeMethods.DeviceIoControl(m_CurrentHandle, dwIOControlCode, tgtptr, bTrackData.Length, tgtptr, bTrackData.Length, iCount, 0)
                Catch ex As Exception
                    bRes = False
                End Try
            End If
            ' The reply is copied back only when DeviceIoControl reports success; on failure or an
            ' exception the result is returned with m_bHasData False.
            If bRes Then
                Marshal.Copy(tgtptr, bTrackData, 0, bTrackData.Length)
            End If

            Marshal.FreeHGlobal(tgtptr)

            If bRes Then
                ' Got some data
                If TrackResult.Decode(bTrackData) Then
                    TrackResult.m_bHasData = True
                End If
            End If
        End If

        Return TrackResult
    End Function

    Public Sub Close()
        ' Only the -1 failure value skips CloseHandle, and any exception from it is ignored.
        If m_CurrentHandle <> -1 Then
            Try
                NativeMethods.CloseHandle(m_CurrentHandle)
            Catch ex As Exception

            End Try
        End If
    End Sub

    Public Class cTrackResult
        Public Class cTrackData
            Public Enum eTrackStatus
                eSuccess
                eNoTrack
                eNoStartCode
                eNoStopCode
                eParityError
                eLRCError
                eNoReadData
            End Enum
            Public m_eStatus As eTrackStatus = eTrackStatus.eNoReadData
            Public m_szData As String = String.Empty
            Public m_iDataLen As Integer
            Public m_iStartStatusBlock As Integer
            Public m_iAsciiAdd As Integer
        End Class

        ''' <summary>
        ''' Three track slots, indices 0 to 2, each filled in by the constructor.
        ''' </summary>
        Public m_arrTrackData(2) As cTrackData
        Public m_bHasData As Boolean = False
        Public Sub New()
            Dim I As Integer
            For I = 0 To m_arrTrackData.Length - 1

                m_arrTrackData(I) = New cTrackData
                ' Each track gets the offset of its status byte in the reply and the value added
                ' to each data byte to form a character; the third track keeps an add of 0.
                Select Case I
                    Case 0
                        m_arrTrackData(I).m_iStartStatusBlock = 1
                        m_arrTrackData(I).m_iAsciiAdd = &H20
                    Case 1
                        m_arrTrackData(I).m_iStartStatusBlock = 79
                        m_arrTrackData(I).m_iAsciiAdd = &H30

                    Case 2
                        m_arrTrackData(I).m_iStartStatusBlock = 118

                End Select
            Next
        End Sub

        Public Function Decode(ByVal arrBytes() As Byte) As Boolean
            Dim bRes As Boolean = False
            Dim iTrackBlockLen As Integer = 1 + 76
            Dim iStartPos As Integer = 1
            Dim I As Integer
            Dim J As Integer
            For I = 0 To m_arrTrackData.Length - 1
                iStartPos = m_arrTrackData(I).m_iStartStatusBlock
                If arrBytes.Length > iStartPos Then

                    ' The status byte is assigned directly to eTrackStatus, so 0 means eSuccess
                    ' and values outside the enum are kept as plain numbers.
                    m_arrTrackData(I).m_eStatus = arrBytes(iStartPos)
                    iStartPos += 1
                    m_arrTrackData(I).m_iDataLen = arrBytes(iStartPos)
                    iStartPos += 1


                    ' The data bytes follow the length byte and each is shifted by m_iAsciiAdd: on
                    ' the first track, &H11 plus &H20 gives &H31, the character "1".
                    If m_arrTrackData(I).m_iDataLen > 0 Then
                        J = 0
                        m_arrTrackData(I).m_szData = String.Empty
                        While J < m_arrTrackData(I).m_iDataLen
                            m_arrTrackData(I).m_szData += Chr(arrBytes(iStartPos) + m_arrTrackData(I).m_iAsciiAdd)
                            iStartPos += 1
                            J += 1
                        End While
                    End If
                End If
            Next
            ' Succeeds if any one track reports eSuccess, even when the other tracks carry error
            ' statuses.
            For I = 0 To m_arrTrackData.Length - 1
                If m_arrTrackData(I).m_eStatus = cTrackData.eTrackStatus.eSuccess Then
                    bRes = True
                    Exit For
                End If
            Next
            Return bRes
        End Function
    End Class

End Class
