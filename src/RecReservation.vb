' Carries table reservations and point-of-sale line items as text records whose fields are
' separated by ChrW(31), the ASCII unit separator. cReservationRec holds one reservation in
' memory. It is filled either from a cReservation row through InitFromDatabase or from text
' through DecodeString, and ReplyString turns it back into text; fields 0 to 4 have the same order
' in both directions. cReservation describes the Reservations table with metadata that is built
' once and shared by every instance, and it offers lookups that build a WHERE clause for the
' inherited Find. cSalesBroadcast owns one UDP socket opened in its constructor: SendSales builds
' a line-item record, DataTransmit wraps it in a framed byte buffer and sends it to the terminal's
' broadcast address, and after CloseSocket every send returns False.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Text
Imports System.Threading
Imports System.Net.Sockets

' Holding reservations.
Public Class cReservationRec
    ''' <summary>
    ''' m_lDataBaseID through m_lCovers are parts 0 to 4 of the separated text, in this order, for
    ''' both DecodeString and ReplyString; adding a field means changing both methods and the Select
    ''' Case positions together.
    ''' </summary>
    Public m_lDataBaseID As Long
    Public m_TableNo As Long
    Public m_szCustomerName As String
    ''' <summary>
    ''' Status travels as its integer value, so 1 in the text becomes eHolding; a number with no
    ''' member is still stored as that raw number.
    ''' </summary>
    Public m_Status As eStatus
    Public m_lCovers As Long

    ''' <summary>
    ''' Copies the five columns registered in cReservation.New from the record's current row, so the
    ''' names used here must match those AddField calls exactly.
    ''' </summary>
    Public Sub InitFromDatabase(ByVal objrec As cReservation)
        m_lDataBaseID = objrec.Fields("ID")
        m_TableNo = objrec.Fields("TableNo")
        m_szCustomerName = objrec.Fields("CustomerName")
        m_Status = objrec.Fields("Status")
        m_lCovers = objrec.Fields("Covers")
    End Sub

    ''' <summary>
    ''' Fills fields by position from text such as 5, 12, A, 1, 4, each followed by ChrW(31). With
    ''' fewer parts the remaining fields keep their earlier values. Parts past the fifth fall
    ''' outside the Select Case and are ignored, including the empty part left by a trailing
    ''' separator.
    ''' </summary>
    Public Sub DecodeString(ByVal szData As String)
        ' Decode data from our seperator string.
        Dim arrStr As String()
        ' Split keeps empty parts, so two adjacent separators give an empty string, which Val
        ' turns into 0. The customer name must not contain ChrW(31), or Status and Covers shift
        ' one position.
        arrStr = Split(szData, ChrW(31))

        Dim szStr As String = String.Empty
        Dim iIndex As Integer = 0

        For Each szStr In arrStr
            Select Case iIndex
                Case 0
                    Try
                        ' Val reads leading digits and stops at the first character it cannot use,
                        ' e.g. "12x" gives 12 and "abc" gives 0, so malformed numbers become
                        ' partial values rather than exceptions.
                        m_lDataBaseID = Val(szStr)
                    Catch ex As Exception
                    End Try

                Case 1
                    Try
                        m_TableNo = Val(szStr)
                    Catch ex As Exception
                    End Try

                Case 2
                    Try
                        m_szCustomerName = szStr
                    Catch ex As Exception
                    End Try


                Case 3
                    Try
                        m_Status = Val(szStr)
                    Catch ex As Exception
                    End Try

                Case 4
                    Try
                        m_lCovers = Val(szStr)
                    Catch ex As Exception
                    End Try

            End Select

            ' Counts parts so that each one lands in the field for its position.
            iIndex = iIndex + 1
        Next

    End Sub

    ''' <summary>
    ''' Produces the text DecodeString reads, with a separator after every field including the last.
    ''' For example, ID 5, table 12, name A, eHolding and 4 covers give 5, 12, A, 1, 4, each
    ''' followed by ChrW(31).
    ''' </summary>
    Public Function ReplyString() As String
        ' Encode the object into a string seperated with special objects.
        Dim szData As String

        szData = String.Empty & m_lDataBaseID & ChrW(31)
        szData = szData & m_TableNo & ChrW(31)
        szData = szData & m_szCustomerName & ChrW(31)
        szData = szData & m_Status & ChrW(31)
        szData = szData & m_lCovers & ChrW(31)

        Return szData
    End Function

    Public Enum eStatus
        eNone = 0
        eHolding = 1
    End Enum

End Class

''' <summary>
''' Row access for the Reservations table on top of cRecordset; the column list and the index list
''' are built by the first constructor call and reused by every later instance.
''' </summary>
Public Class cReservation
    Inherits cRecordset

    ''' <summary>
    ''' Shared, so every cReservation reports the same metadata through the overridden properties
    ''' below.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property

    Public Overrides ReadOnly Property ProgramInfo() As cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property

    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property

    Public Sub New()
        TableName = "Reservations"

        ' The Is Nothing tests make this build run only on the first construction; later instances
        ' only set TableName.
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection()

            ' These column names are the ones InitFromDatabase reads, and ID is the key field that
            ' FindByID filters on.
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6)
            AddField("TableNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10)
            AddField("CustomerName", cFieldInfo.enumdbFieldType.nVarCharField, , 60)
            AddField("Status", cFieldInfo.enumdbFieldType.NumericField, 0, 6)
            AddField("Covers", cFieldInfo.enumdbFieldType.NumericField, 0, 10)

        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection()

            ' Declares one index, numbered 1, over TableNo, the column FindReservation filters on.
            Dim FieldNames() As String = {"TableNo"}
            AddIndex(1, FieldNames, False)

        End If
    End Sub

    Public Overrides Sub UpdateCache()
        ' Nothing to cache.
    End Sub

#Region "FindReservation(Table, status)"
    ''' <summary>
    ''' Builds the WHERE text from whichever filters are set: eNone skips the status test, and a
    ''' table number of 0 or less skips the table test. Table 12 with eHolding gives " Status = 1
    ''' AND TableNo = 12"; with neither filter the empty string goes to Find.
    ''' </summary>
    Public Function FindReservation(ByVal lTableNo As Long, ByVal eStatus As cReservationRec.eStatus, ByVal bReadOnly As Boolean) As Boolean
        ' Search based on a table number and status.
        Dim szWhere As String
        szWhere = String.Empty

        If eStatus <> cReservationRec.eStatus.eNone Then
            If szWhere.Length > 0 Then szWhere = szWhere & " AND"
            ' Concatenating the enum writes its number, not its name.
            szWhere = szWhere & " Status = " & eStatus
            ' Dont need to filter of type else we could change base table to another type.
        End If

        If lTableNo > 0 Then
            ' The AND is added only when a status condition is already present.
            If szWhere.Length > 0 Then szWhere = szWhere & " AND"
            szWhere = szWhere & " TableNo = " & lTableNo
        End If

        Return Find(szWhere, bReadOnly)
    End Function
#End Region

#Region "FindByID"
    ''' <summary>
    ''' Builds "ID = 5" for ID 5 and passes it with bReadOnly to the inherited Find, returning
    ''' Find's result.
    ''' </summary>
    Public Function FindByID(ByVal lID As Long, ByVal bReadOnly As Boolean) As Boolean
        ' Finds reservation by ID. This is the key and should be unique(?)
        Dim szWhere As String

        szWhere = "ID = " & lID
        Return Find(szWhere, bReadOnly)
    End Function
#End Region

End Class


''' <summary>
''' Sends sales lines as UDP datagrams to the broadcast address of the terminal held in ThisEcr.
''' </summary>
Public Class cSalesBroadcast

    ''' <summary>
    ''' Created once in InitSocket and reused for every send until CloseSocket sets it to Nothing.
    ''' </summary>
    Private m_objSocket As Socket
    Private m_iPort As Integer
    ''' <summary>
    ''' Destination endpoint, rebuilt from the IP text on each send.
    ''' </summary>
    Private m_Encrp As System.Net.IPEndPoint
    ''' <summary>
    ''' Supplies the terminal number written into the frame and the record, and the broadcast
    ''' address; SendSales returns False while this is Nothing.
    ''' </summary>
    Private m_objThisEcr As cECRRec

    Public Property ThisEcr() As cECRRec
        Get
            Return m_objThisEcr
        End Get
        Set(ByVal value As cECRRec)
            m_objThisEcr = value
        End Set
    End Property

    ''' <summary>
    ''' The port defaults to 9333 and is used for every destination. The socket opens here, so a
    ''' failure shows only as later sends returning False.
    ''' </summary>
    Public Sub New(ByVal ThisEcr As cECRRec, Optional ByVal lSendPort As Integer = 9333)
        MyBase.New()
        m_objSocket = Nothing
        m_Encrp = Nothing
        m_objThisEcr = ThisEcr
        m_iPort = lSendPort
        InitSocket()
    End Sub

    Private Sub InitSocket()

        Try
            ' IPv4 datagram socket; if creation throws, the field stays Nothing and the option
            ' setup below is skipped.
            m_objSocket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)

        Catch objException As Exception
            m_objSocket = Nothing

        End Try

        If m_objSocket IsNot Nothing Then
            Try
                ' Send and receive timeouts are given in milliseconds, here ten seconds each.
                m_objSocket.SetSocketOption(SocketOptionLevel.Socket, _
                    SocketOptionName.ReceiveTimeout, 10000)
                m_objSocket.SetSocketOption(SocketOptionLevel.Socket, _
                    SocketOptionName.SendTimeout, 10000)

                ' Without this flag the socket refuses SendTo to a broadcast address.
                m_objSocket.EnableBroadcast = True

            Catch objException As Exception
                ' Some error initialising socket.
            End Try
        End If

    End Sub

    ''' <summary>
    ''' A second call finds the field already Nothing and does nothing.
    ''' </summary>
    Public Sub CloseSocket()
        If m_objSocket Is Nothing = False Then
            Try
                m_objSocket.Close()

            Catch objException As Exception
                ' Nothing we can do.
            End Try
            ' Cleared even when Close throws, so later sends fail inside their Try and return
            ' False.
            m_objSocket = Nothing
        End If

    End Sub


    ''' <summary>
    ''' ASCII encoding writes one byte per character and replaces any character above 127 with "?",
    ''' so "café" is sent as "caf?".
    ''' </summary>
    Private Function ConvertStringToByteArray(ByVal stringToConvert As String) As Byte()
        Return (New System.Text.ASCIIEncoding).GetBytes(stringToConvert)
    End Function

    ''' <summary>
    ''' Builds the frame: byte 0 is zero, byte 1 is the terminal number capped at 255, and byte 2 is
    ''' lIPNo. Bytes 3 to 10 hold the total frame length as an 8-byte Long from BitConverter in the
    ''' machine's byte order, then come the data and a final 255. For 20 data bytes the total is 3 +
    ''' 8 + 20 + 1 = 32, the data fill bytes 11 to 30, and byte 31 holds 255.
    ''' </summary>
    Private Function CreateSendBuff(ByVal arrDataBuff As Byte()) As Byte()

        ' PC-5195
        Dim lTermNo As Integer = 0
        Dim lIPNo As Integer = 0
        Dim lTermLen As Long
        Dim lIPLen As Long
        Dim lDataLen As Long
        Dim lTotalLen As Long
        Dim arrIPBytes As Byte()
        Dim arrSendBuff As Byte()

        If m_objThisEcr IsNot Nothing Then
            lTermNo = m_objThisEcr.EcrNo
        End If

        ' Byte 1 holds a single byte, so terminal 300 is sent as 255.
        If lTermNo > 255 Then lTermNo = 255
        If lIPNo > 255 Then lIPNo = 255
        lDataLen = arrDataBuff.Length

        lTermLen = 8
        lIPLen = 3

        ReDim arrIPBytes(lTermLen - 1)
        ' The extra 1 is the closing 255 byte.
        lTotalLen = lIPLen + lTermLen + lDataLen + 1

        arrIPBytes = BitConverter.GetBytes(lTotalLen)
        ReDim arrSendBuff(lTotalLen - 1)

        ' Now create the total buffer.
        arrSendBuff(0) = 0
        arrSendBuff(1) = lTermNo
        Try
            arrSendBuff(2) = lIPNo
        Catch objException As Exception
            arrSendBuff(2) = 0
        End Try

        Array.Copy(arrIPBytes, 0, arrSendBuff, lIPLen, arrIPBytes.Length)
        Array.Copy(arrDataBuff, 0, arrSendBuff, lTermLen + lIPLen, lDataLen)
        arrSendBuff(lTotalLen - 1) = 255

        Return arrSendBuff
    End Function

    ''' <summary>
    ''' Sends one framed datagram to szIP on m_iPort and returns True only when the reported byte
    ''' count reaches the frame length. IP text that IPAddress.Parse rejects returns False at once.
    ''' A Nothing socket throws inside the Try and also ends in False.
    ''' </summary>
    Private Function DataTransmit(ByVal szData As String, ByVal szIP As String) As Boolean
        Dim bResult As Boolean
        Dim iBytesSent As Integer
        Dim iTotalSent As Integer

        bResult = False
        iBytesSent = 0
        iTotalSent = 0

        If szData Is Nothing Then
            szData = String.Empty
        End If

        Try
            m_Encrp = New System.Net.IPEndPoint(Net.IPAddress.Parse(szIP), m_iPort)

        Catch objException As Exception
            Return False
        End Try

        Dim arrBytesToSend As Byte()
        Dim arrDataToSend As Byte()

        arrBytesToSend = ConvertStringToByteArray(szData)
        arrDataToSend = CreateSendBuff(arrBytesToSend)

        While iTotalSent < arrDataToSend.Length

            Try
                ' Each pass sends the whole frame from offset 0; a UDP send reports the full
                ' length or throws, so one pass normally finishes, and a zero count or an
                ' exception leaves the loop early.
                iBytesSent = m_objSocket.SendTo(arrDataToSend, 0, arrDataToSend.Length, _
                SocketFlags.None, m_Encrp)

            Catch objException As Exception
                iBytesSent = 0
            End Try
            If iBytesSent < 1 Then
                Exit While
            End If
            iTotalSent = iTotalSent + iBytesSent
        End While

        If iTotalSent >= arrDataToSend.Length Then
            bResult = True
        Else
            bResult = False
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Sends szData as plain ASCII, without the frame, to szIP. Returns True when any bytes were
    ''' reported sent. Returns False when the socket is Nothing, the IP text does not parse, SendTo
    ''' throws, or szData is empty, since the loop then never runs.
    ''' </summary>
    Private Function TransmitSales(ByVal szData As String, ByVal szIP As String) As Boolean
        Dim bResult As Boolean
        Dim iBytesSent As Integer
        Dim iTotalSent As Integer

        bResult = False
        iBytesSent = 0
        iTotalSent = 0

        If szData Is Nothing Then
            szData = String.Empty
        End If

        If m_objSocket IsNot Nothing Then

            Try
                m_Encrp = New System.Net.IPEndPoint(Net.IPAddress.Parse(szIP), m_iPort)

            Catch objException As Exception
                Return False
            End Try

            Dim arrBytesToSend As Byte()

            arrBytesToSend = ConvertStringToByteArray(szData)

            While iTotalSent < arrBytesToSend.Length

                Try
                    iBytesSent = m_objSocket.SendTo(arrBytesToSend, 0, arrBytesToSend.Length, _
                    SocketFlags.None, m_Encrp)

                Catch objException As Exception
                    iBytesSent = 0
                    Return False
                End Try

                iTotalSent = iTotalSent + iBytesSent

            End While

            ' Cleared after the send, whereas DataTransmit leaves its endpoint in place.
            m_Encrp = Nothing

        End If

        If iTotalSent > 0 Then
            bResult = True
        Else
            bResult = False
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Builds one line-item record of ChrW(31)-terminated fields ending in CRLF and sends it
    ''' framed, through DataTransmit, to ThisEcr's broadcast address. Returns False without sending
    ''' when ThisEcr or objTransItem is Nothing.
    ''' </summary>
    Public Function SendSales(ByVal objTrans As cTransaction, ByVal objTransItem As cTransItem, ByVal bTrainingMode As Boolean, ByVal iQty As Integer, ByVal bQtyOverride As Boolean, ByVal bWastage As Boolean) As Boolean
        Dim szData As String
        szData = String.Empty

        ' Send the sales to all specified customer display terminals.
        If m_objThisEcr Is Nothing Then
            Return False
        End If

        If objTransItem IsNot Nothing Then
            ' The terminal number is padded to three digits, e.g. 7 becomes 007; numbers above 999
            ' keep all their digits.
            szData = szData & m_objThisEcr.EcrNo.ToString.PadLeft(3, "0"c) & ChrW(31)    ' Source EcrNo
            szData = szData & CInt(objTransItem.LineType) & ChrW(31)
            szData = szData & objTransItem.Offset & ChrW(31)
            ' bQtyOverride replaces the item's own quantity with iQty.
            If bQtyOverride Then
                szData = szData & iQty & ChrW(31)
            Else
                szData = szData & objTransItem.Quantity & ChrW(31)
            End If

            szData = szData & objTransItem.Description & ChrW(31)
            szData = szData & objTransItem.TotalValue & ChrW(31)
            szData = szData & objTransItem.ClerkSoldItem & ChrW(31)
            szData = szData & objTransItem.DateSold & ChrW(31)
            szData = szData & objTransItem.TimeSold & ChrW(31)
            If objTransItem.ErrorCorrected Then
                szData = szData & "1" & ChrW(31)
            Else
                szData = szData & "0" & ChrW(31)
            End If
            ' Boolean flags are sent as the text 1 or 0.
            If bTrainingMode = True Then
                szData = szData & "1" & ChrW(31)
            Else
                szData = szData & "0" & ChrW(31)
            End If
            szData = szData & objTransItem.CIDType & ChrW(31)

            ' 108 - 113 changes.
            ' TA_TOTAL_ITEM_COUNT_BUT[1][Fieldname]
            ' Supply Total number of Items (Qty) in Transaction. Currently only supply on FinalLine of transaction.
            If objTransItem.LineType = cTransItem.eLineTypes.eFinalLine Then
                ' objTrans is read only for final lines, so other lines never touch it.
                szData = szData & objTrans.PluCount(False, True) & ChrW(31)
            Else
                szData = szData & "0" & ChrW(31)
            End If

            ' 114 Correct Status 
            szData = szData & CInt(objTransItem.CorrectedStatus) & ChrW(31)

            ' 115 Line Sale Mode 
            szData = szData & CInt(objTransItem.LineSalesMode) & ChrW(31)
            ' 116 Line Sale Type 
            szData = szData & CInt(objTransItem.LineSalesType) & ChrW(31)
            ' 117 Line Key
            szData = szData & objTransItem.LineKey & ChrW(31)

            ' 118 Wasted or timeout item
            szData = szData & cRecordset.BoolToInt(bWastage) & ChrW(31)

            ' CRLF marks the end of the record after its last separator.
            If szData.Length > 0 Then szData = szData & vbCrLf

        End If

        If szData.Length > 0 Then
            Return DataTransmit(szData, m_objThisEcr.BroadcastAddress)
        Else
            Return False
        End If

    End Function

End Class
