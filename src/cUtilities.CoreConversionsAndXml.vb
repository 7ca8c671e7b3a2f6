Partial Public Class cUtilities

#Region "Separators"

    Public Enum eAsciiCodes
        ''' <summary>The unit separator that ends each field of a RenvaDex record.</summary>
        SEPERATECHAR = 31
    End Enum

    ''' <summary>
    ''' Separates the fields of a table row written to a text file.
    ''' </summary>
    Public Const CH_RECORDSET_FIELD As String = ChrW(31)

    ''' <summary>
    ''' Separates the fields of a line in a remote comms program file, the same unit separator
    ''' that cRecordset.CreateBackOfficeProgData puts between line fields by default.
    ''' </summary>
    Public Const COMMS_SEP As String = ChrW(31)

#End Region

#Region "Dates"

    ''' <summary>
    ''' The date from its parts, day first. Parts that do not form a valid date, such as the zeros
    ''' a missing or unreadable field leaves, give 1 January 1900, the "no date" value that the
    ''' Year &gt; 1900 tests read as unset.
    ''' </summary>
    Public Shared Function MakeDate(ByVal iDay As Integer, ByVal iMonth As Integer, ByVal iYear As Integer,
                                    Optional ByVal iHour As Integer = 0, Optional ByVal iMinute As Integer = 0, Optional ByVal iSecond As Integer = 0) As DateTime
        Try
            Return New DateTime(iYear, iMonth, iDay, iHour, iMinute, iSecond)
        Catch ex As Exception
            Return New DateTime(1900, 1, 1)
        End Try
    End Function

    ''' <summary>
    ''' The short form the kiosk exchanges: "yyMMdd", or "yyMMddHHmmss" with bWithTime. 5 March
    ''' 2024 10:07:02 gives "240305" or "240305100702".
    ''' </summary>
    Public Shared Function ShortDateString(ByVal dtDate As DateTime, ByVal bWithTime As Boolean) As String
        If bWithTime Then
            Return dtDate.ToString("yyMMddHHmmss", System.Globalization.CultureInfo.InvariantCulture)
        End If
        Return dtDate.ToString("yyMMdd", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Reads a date sent as text in any of the forms this till exchanges: ISO 8601
    ''' ("2024-03-05T10:07:02", with or without fractions and zone, or with a space for the
    ''' "T"), the kiosk forms "240305100702" and "240305", "20240305100702", and day first
    ''' "05/03/2024 10:07:02" or "05/03/2024". A zone, when given, is converted to local time.
    ''' Nothing, empty or other text gives the default DateTime in year 1, which the Year &gt; 1900
    ''' tests read as unset.
    ''' </summary>
    Public Shared Function DecodeDateString(ByVal szDate As String) As DateTime
        Dim dtResult As DateTime
        If szDate Is Nothing OrElse szDate.Trim.Length = 0 Then Return dtResult

        Dim arrFormats() As String = {"yyyy-MM-dd'T'HH:mm:ssK", "yyyy-MM-dd'T'HH:mm:ss.FFFFFFFK",
                                      "yyyy-MM-dd HH:mm:ssK", "yyyy-MM-dd HH:mm:ss.FFFFFFFK", "yyyy-MM-dd",
                                      "yyMMddHHmmss", "yyMMdd", "yyyyMMddHHmmss",
                                      "dd/MM/yyyy HH:mm:ss", "dd/MM/yyyy HH:mm", "dd/MM/yyyy"}
        ' TryParseExact leaves the default DateTime when no form fits.
        DateTime.TryParseExact(szDate.Trim, arrFormats, System.Globalization.CultureInfo.InvariantCulture,
                               System.Globalization.DateTimeStyles.None, dtResult)
        Return dtResult
    End Function

#End Region

#Region "Numbers and text"

    ''' <summary>
    ''' True when szValue has at least one character and every character is a digit 0 to 9.
    ''' </summary>
    Public Shared Function AllNumbers(ByVal szValue As String) As Boolean
        If szValue Is Nothing OrElse szValue.Length = 0 Then Return False
        For Each c As Char In szValue
            If c < "0"c OrElse c > "9"c Then Return False
        Next
        Return True
    End Function

    Public Shared Function IsEven(ByVal lValue As Long) As Boolean
        Return (lValue Mod 2) = 0
    End Function

    ''' <summary>
    ''' Adds chEnd to szValue unless it already ends with it. Nothing becomes chEnd alone.
    ''' </summary>
    Public Shared Sub AppendEnd(ByRef szValue As String, ByVal chEnd As Char)
        If szValue Is Nothing Then szValue = String.Empty
        If Not szValue.EndsWith(chEnd) Then
            szValue &= chEnd
        End If
    End Sub

    ''' <summary>
    ''' Rounds through a string to at most 15 decimal places. This drops binary noise from repeated
    ''' additions: 0.1 + 0.2 gives 0.30000000000000004, which comes back as 0.3. Formatting and
    ''' parsing both use the current culture. If parsing fails, the input is returned unchanged.
    ''' </summary>
    Public Shared Function FormatDouble(ByVal dVal As Double) As Double

        Dim dRval As Double = 0.0

        Dim szVal As String = dVal.ToString("#0.###############")
        Try
            dRval = CDbl(szVal)
        Catch ex As Exception
            dRval = dVal
        End Try
        Return dRval

    End Function

    ''' <summary>
    ''' A hex number, with or without a leading "&amp;H" or "0x": "&amp;H1F" and "1f" both give 31.
    ''' Nothing, empty or text that is not hex gives 0.
    ''' </summary>
    Public Shared Function hextoLong(ByVal szHex As String) As Long
        Dim lValue As Long = 0
        If szHex IsNot Nothing Then
            Dim szDigits As String = szHex.Trim
            If szDigits.StartsWith("&H", StringComparison.OrdinalIgnoreCase) OrElse szDigits.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then
                szDigits = szDigits.Substring(2)
            End If
            If szDigits.Length > 0 Then
                Try
                    lValue = Convert.ToInt64(szDigits, 16)
                Catch ex As Exception
                    lValue = 0
                End Try
            End If
        End If
        Return lValue
    End Function

    ''' <summary>
    ''' As hextoLong; a value beyond the Integer range gives 0.
    ''' </summary>
    Public Shared Function hextoInt(ByVal szHex As String) As Integer
        Dim lValue As Long = hextoLong(szHex)
        If lValue > Integer.MaxValue OrElse lValue < Integer.MinValue Then Return 0
        Return CInt(lValue)
    End Function

    ''' <summary>
    ''' As hextoLong; a value beyond 0 to 255 gives 0.
    ''' </summary>
    Public Shared Function hextoByte(ByVal szHex As String) As Byte
        Dim lValue As Long = hextoLong(szHex)
        If lValue > Byte.MaxValue OrElse lValue < Byte.MinValue Then Return 0
        Return CByte(lValue)
    End Function

#End Region

#Region "Fixed width frames"

    ''' <summary>
    ''' szText cut or padded to exactly iLength characters with the first character of szPad (a
    ''' space when szPad is empty). bLeftJustify pads on the right and keeps the start of a text
    ''' that is too long; otherwise the text is padded on the left and its end is kept.
    ''' FormatString("7", 2, False, "0") gives "07" and FormatString("ID#1", 6, True, " ") gives
    ''' "ID#1  ".
    ''' </summary>
    Public Shared Function FormatString(ByVal szText As String, ByVal iLength As Integer, ByVal bLeftJustify As Boolean, ByVal szPad As String) As String
        If szText Is Nothing Then szText = String.Empty
        If iLength < 1 Then Return String.Empty
        Dim chPad As Char = " "c
        If szPad IsNot Nothing AndAlso szPad.Length > 0 Then chPad = szPad(0)

        If bLeftJustify Then
            Return szText.PadRight(iLength, chPad).Substring(0, iLength)
        End If
        Dim szPadded As String = szText.PadLeft(iLength, chPad)
        Return szPadded.Substring(szPadded.Length - iLength)
    End Function

    ''' <summary>
    ''' A money value in major units with two decimals and a "." point, right justified in
    ''' iLength characters: FormatValAsString(12.5, 8, "0") gives "00012.50".
    ''' </summary>
    Public Shared Function FormatValAsString(ByVal dValue As Double, ByVal iLength As Integer, ByVal szPad As String) As String
        Return FormatString(dValue.ToString("0.00", System.Globalization.CultureInfo.InvariantCulture), iLength, False, szPad)
    End Function

    ''' <summary>
    ''' iLength characters of szData from the 1-based position iStart, as Mid counts them. Nothing,
    ''' or a start before 1 or past the end, gives an empty string; a length running past the end
    ''' gives what there is.
    ''' </summary>
    Public Shared Function GetString(ByVal szData As String, ByVal iStart As Integer, ByVal iLength As Integer) As String
        If szData Is Nothing OrElse iStart < 1 OrElse iStart > szData.Length OrElse iLength < 1 Then Return String.Empty
        Return Mid(szData, iStart, iLength)
    End Function

    ''' <summary>
    ''' The text between the first szStart and the next szEnd after it, both left out. An empty
    ''' string when either marker is missing.
    ''' </summary>
    Public Shared Function GetDataBlock(ByVal szData As String, ByVal szStart As String, ByVal szEnd As String) As String
        If szData Is Nothing OrElse szStart Is Nothing OrElse szEnd Is Nothing Then Return String.Empty
        Dim iStart As Integer = szData.IndexOf(szStart, StringComparison.Ordinal)
        If iStart < 0 Then Return String.Empty
        iStart += szStart.Length
        Dim iEnd As Integer = szData.IndexOf(szEnd, iStart, StringComparison.Ordinal)
        If iEnd < 0 Then Return String.Empty
        Return szData.Substring(iStart, iEnd - iStart)
    End Function

    ''' <summary>
    ''' The checksum of a room-system frame: the sum of the character codes of szData, kept to 16
    ''' bits, as four upper-case hex digits. "AB" gives "0083".
    ''' </summary>
    Public Shared Function CalcCheckSum(ByVal szData As String) As String
        Dim lSum As Long = 0
        If szData IsNot Nothing Then
            For Each c As Char In szData
                lSum = (lSum + AscW(c)) And &HFFFF
            Next
        End If
        Return lSum.ToString("X4")
    End Function

#End Region

#Region "XML"

    ''' <summary>
    ''' The text of the first node in objNodes named szField (matched exactly), or an empty string.
    ''' </summary>
    Public Shared Function GetXMLValue(ByVal objNodes As System.Xml.XmlNodeList, ByVal szField As String) As String
        If objNodes IsNot Nothing Then
            For Each objNode As System.Xml.XmlNode In objNodes
                If objNode.Name = szField Then Return objNode.InnerText
            Next
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' The text of the first element named szField anywhere in the XML text szXML. Text that is
    ''' not XML, or has no such element, gives an empty string.
    ''' </summary>
    Public Shared Function GetXMLValue(ByVal szXML As String, ByVal szField As String) As String
        Dim objDoc As New System.Xml.XmlDocument
        Try
            objDoc.LoadXml(szXML)
        Catch ex As Exception
            Return String.Empty
        End Try
        Return GetXMLValue(objDoc.GetElementsByTagName(szField), szField)
    End Function

    ''' <summary>
    ''' As GetXMLValue, read as StringToBool reads it.
    ''' </summary>
    Public Shared Function GetXMLValue_Bool(ByVal objNodes As System.Xml.XmlNodeList, ByVal szField As String) As Boolean
        Return StringToBool(GetXMLValue(objNodes, szField))
    End Function

    ''' <summary>
    ''' As GetXMLValue, read as StringToDouble reads it, with "." as the decimal point whatever the
    ''' culture.
    ''' </summary>
    Public Shared Function GetXMLValue_Double(ByVal objNodes As System.Xml.XmlNodeList, ByVal szField As String) As Double
        Return StringToDouble(GetXMLValue(objNodes, szField))
    End Function

    Public Shared Function GetXMLValue_Long(ByVal objNodes As System.Xml.XmlNodeList, ByVal szField As String) As Long
        Return StringToLong(GetXMLValue(objNodes, szField))
    End Function

#End Region

#Region "Files and serialisation"

    ''' <summary>
    ''' False for Nothing, an empty name or a folder.
    ''' </summary>
    Public Shared Function FileExists(ByVal szFileName As String) As Boolean
        If szFileName Is Nothing OrElse szFileName.Length = 0 Then Return False
        Return System.IO.File.Exists(szFileName)
    End Function

    ''' <summary>
    ''' Writes objSource to objStream with the BinaryFormatter. m_lFileLen is the stream's length
    ''' afterwards.
    ''' </summary>
    Public Shared Function Serialize(ByVal objSource As Object, ByVal objStream As System.IO.Stream) As SerializeResult
        Dim objResult As New SerializeResult
        Try
            Dim objFormatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            objFormatter.Serialize(objStream, objSource)
            objStream.Flush()
            objResult.m_lFileLen = objStream.Length
        Catch ex As Exception
            objResult.m_bError = True
            objResult.m_szError = ex.Message
        End Try
        Return objResult
    End Function

    ''' <summary>
    ''' Reads objResult from objStream, from its current position, with the BinaryFormatter and
    ''' CustomBinder, so only this program's types and the framework's ArrayList and Object are
    ''' made. On an error objResult is left as it was.
    ''' </summary>
    Public Shared Function Deserialize(Of T)(ByRef objResult As T, ByVal objStream As System.IO.Stream) As DeSerializeResult
        Dim objRet As New DeSerializeResult
        Try
            Dim objFormatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            objFormatter.Binder = New CustomBinder()
            objResult = DirectCast(objFormatter.Deserialize(objStream), T)
            objRet.m_lFileLen = objStream.Length
        Catch ex As Exception
            objRet.m_bError = True
            objRet.m_szError = ex.Message
        End Try
        Return objRet
    End Function

    ''' <summary>
    ''' A deep copy of objSource through a serialise round trip in memory. If that fails objCopy is
    ''' left as it was.
    ''' </summary>
    Public Shared Sub SerializeCopy(Of T)(ByVal objSource As T, ByRef objCopy As T)
        Using objStream As New System.IO.MemoryStream()
            If Not Serialize(objSource, objStream).m_bError Then
                objStream.Position = 0
                Deserialize(objCopy, objStream)
            End If
        End Using
    End Sub

#End Region

#Region "System"

    ''' <summary>
    ''' The certificates in the local machine's personal store, keyed by thumbprint, each with its
    ''' friendly name, or its subject when it has none. An empty list when the store cannot be
    ''' read.
    ''' </summary>
    Public Shared Function GetSSLCertificates() As SortedList
        Dim arrCerts As New SortedList
        Dim objStore As New System.Security.Cryptography.X509Certificates.X509Store(System.Security.Cryptography.X509Certificates.StoreName.My,
                                                                                     System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine)
        Try
            objStore.Open(System.Security.Cryptography.X509Certificates.OpenFlags.ReadOnly)
            For Each objCert As System.Security.Cryptography.X509Certificates.X509Certificate2 In objStore.Certificates
                If Not arrCerts.ContainsKey(objCert.Thumbprint) Then
                    If objCert.FriendlyName IsNot Nothing AndAlso objCert.FriendlyName.Length > 0 Then
                        arrCerts.Add(objCert.Thumbprint, objCert.FriendlyName)
                    Else
                        arrCerts.Add(objCert.Thumbprint, objCert.Subject)
                    End If
                End If
            Next
        Catch ex As Exception
        Finally
            objStore.Close()
        End Try
        Return arrCerts
    End Function

    ''' <summary>
    ''' True when SQL Server Express LocalDB has a version registered on this machine.
    ''' </summary>
    Public Shared Function LocalDbInstalled() As Boolean
        Try
            Using objKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server Local DB\Installed Versions")
                Return objKey IsNot Nothing AndAlso objKey.SubKeyCount > 0
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

End Class
