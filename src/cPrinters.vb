' Holds the PrinterNetwork recordset along with the printer lookup data that setup screens use.
' That data covers code page records that turn a code page number into printer byte sequences, a
' character-to-number map read from a per-code-page text file, and enums for models, comms, backup
' and handshake. The first constructor call builds the shared field, program, index and code page
' lists, and every later instance reuses them. Printer rows are read straight from the table to
' fill combos, list views and the printed program report, or through a shared cache keyed by
' PrinterNo that Cache, UpdateCache, FindCache and RemoveCacheRec keep in step.
Imports System.Text
Imports CustomControl

''' <summary>
''' Recordset over PrinterNetwork. The field list, code pages and cache are all Shared, so every
''' instance sees the same data, and only the first constructor builds it.
''' </summary>
Public Class cPrinters
    Inherits cRecordset

    ''' <summary>
    ''' Shared map from Integer PrinterNo to cPrintersRec, left as Nothing until Cache or
    ''' UpdateCache first runs. Keys must be Integer, because a Hashtable compares boxed values by
    ''' type and a String "5" never matches an Integer 5. That is why RemoveCacheRec converts its
    ''' key before removing.
    ''' </summary>
    Private Shared m_Cache As Hashtable = Nothing
    ''' <summary>
    ''' Shared list of cCodePageRec, filled once by the first constructor. Its order is the order
    ''' InitCodePageCombo shows, and GetCodePageRec searches it from the start.
    ''' </summary>
    Private Shared m_arrCodePages As ArrayList = Nothing

    ''' <summary>
    ''' Maps text to numbers for one code page, using a text file named after that code page number.
    ''' Call LoadEncoding before GetASCII; until then the map is empty and GetASCII always falls
    ''' back to Asc.
    ''' </summary>
    Public Class cCustomEncoding
        ''' <summary>
        ''' Prefix that the file name is appended to directly, so it must already end with a path
        ''' separator.
        ''' </summary>
        Private m_szAppPath As String
        Private m_iEncoding As Integer
        ''' <summary>
        ''' Records keyed by the three-digits-per-byte string built from a character's UTF-16 bytes,
        ''' as produced by cEncRec.Decode and rebuilt by GetASCII.
        ''' </summary>
        Private m_arrRecs As New Hashtable

        ''' <summary>
        ''' One line of the code page file: leading character text followed by a three-digit number.
        ''' </summary>
        Private Class cEncRec
            Public m_szChar As String
            Public m_iNo As Integer
            ''' <summary>
            ''' Despite the name, holds each UTF-16 byte written as a three-digit decimal number,
            ''' all concatenated.
            ''' </summary>
            Public m_szHEXVal As String
            Private m_arrBytes As Byte()

            Public Sub New()
            End Sub

            ''' <summary>
            ''' Never returns Nothing, so it can always be used as a Hashtable key; a line that
            ''' failed to parse gives an empty string.
            ''' </summary>
            Public ReadOnly Property HexVal As String
                Get
                    If m_szHEXVal Is Nothing Then Return String.Empty
                    Return m_szHEXVal
                End Get
            End Property

            Public ReadOnly Property CharVal As String
                Get
                    If m_szChar Is Nothing Then Return String.Empty
                    Return m_szChar
                End Get
            End Property

            ''' <summary>
            ''' The number read from the last three characters of the line; it stays 0 if Decode
            ''' failed before parsing it.
            ''' </summary>
            Public ReadOnly Property ASCRef As Integer
                Get
                    Return m_iNo
                End Get
            End Property

            ''' <summary>
            ''' Splits a line into its trailing three-digit number and the leading text, then builds
            ''' the lookup key from that text. Example: "A065" gives m_iNo 65, m_szChar "A", Unicode
            ''' bytes 65 and 0, and key "065000". Lines shorter than four characters are ignored.
            ''' </summary>
            Public Sub Decode(ByVal szLine As String)
                ' Reset first, so an early exit or a caught exception leaves an empty key rather
                ' than one built by an earlier call.
                m_szHEXVal = String.Empty
                If szLine.Length < 4 Then Exit Sub
                Dim enc As New System.Text.UnicodeEncoding
                Try
                    ' Mid$ is 1-based, so for a line of length 4 this reads characters 2 to 4. A
                    ' non-numeric tail makes CInt throw; the Catch below then leaves the key empty
                    ' and m_szChar unset.
                    m_iNo = CInt(Mid$(szLine, szLine.Length - 2, 3))
                    ' Everything before the number is kept, so the text may be longer than one
                    ' character, and each character adds two bytes to the key.
                    m_szChar = Mid$(szLine, 1, szLine.Length - 3)

                    m_arrBytes = enc.GetBytes(CharVal)
                    If m_arrBytes Is Nothing Then Exit Sub
                    For Each b As Byte In m_arrBytes
                        ' Padding every byte to three digits keeps the parts the same width, so
                        ' different byte sequences cannot give the same key: 1,23 gives "001023"
                        ' while 12,3 gives "012003".
                        m_szHEXVal &= b.ToString.PadLeft(3, "0"c)
                    Next b
                Catch ex As Exception
                    'Leave Hex Val Empty
                End Try
            End Sub
        End Class

        ''' <summary>
        ''' Builds the key the same way Decode does and returns the file's number when the loaded
        ''' map has an entry for this text. Otherwise it falls back to VB Asc, which uses the first
        ''' character in the system ANSI code page and raises an error for an empty string.
        ''' </summary>
        Public Function GetASCII(ByVal szChar As String) As Integer
            Dim objRec As cEncRec = Nothing
            ' Encoding.Unicode is UTF-16 little-endian, the same encoding Decode gets from
            ' UnicodeEncoding, so keys built here match keys built there.
            Dim encoding As Encoding = Encoding.Unicode
            Dim bytes As Byte() = encoding.GetBytes(szChar)
            Dim szKey As String = String.Empty
            If bytes IsNot Nothing Then
                For Each b As Byte In bytes
                    ' This format must stay identical to the loop in Decode, or no lookup will
                    ' ever find a record.
                    szKey &= b.ToString.PadLeft(3, "0"c)
                Next b
            End If
            If m_arrRecs.ContainsKey(szKey) Then objRec = CType(m_arrRecs(szKey), cEncRec)
            If objRec IsNot Nothing Then
                Return objRec.ASCRef
            End If
            Return Asc(szChar)
        End Function

        ''' <summary>
        ''' Reads the whole file and returns True once any line of four or more characters has been
        ''' seen, even if none of them parsed. With an app path ending in a separator and encoding
        ''' 864, it opens CodePage_864.txt in that folder and requests Encoding.Unicode for reading.
        ''' </summary>
        Public Function LoadEncoding() As Boolean
            Dim bFound As Boolean = False
            Dim objReader As System.IO.StreamReader = cUtilities.OpenFileStreamReader(m_szAppPath & "CodePage_" & m_iEncoding & ".txt", Encoding.Unicode)
            Dim szLine As String = String.Empty
            If objReader IsNot Nothing Then
                ' szLine starts as an empty string rather than Nothing so the loop is entered at
                ' least once; ReadLine returns Nothing at end of file, which ends the loop.
                Do While szLine IsNot Nothing
                    szLine = objReader.ReadLine
                    If szLine IsNot Nothing Then
                        If szLine.Length >= 4 Then
                            bFound = True
                            Dim objRec As New cEncRec
                            objRec.Decode(szLine)
                            ' The first record for a key wins, and later lines for the same text
                            ' are ignored. Every unparsable line shares the empty key, so only the
                            ' first of those is stored.
                            If Not m_arrRecs.ContainsKey(objRec.HexVal) Then
                                m_arrRecs.Add(objRec.HexVal, objRec)
                            End If
                        End If
                    End If
                Loop
            End If
            ' Called on every path, including when the reader could not be opened.
            cUtilities.CloseStreamReader(objReader)
            Return bFound
        End Function

        ''' <summary>
        ''' Only stores the settings; no file is read until LoadEncoding is called.
        ''' </summary>
        Public Sub New(ByVal szAppPath As String, ByVal iEncoding As Integer)
            m_szAppPath = szAppPath
            m_iEncoding = iEncoding
        End Sub
    End Class

    ''' <summary>
    ''' One selectable code page: the enum value the combo stores, its display text, and the number
    ''' placed in the printer byte sequence.
    ''' </summary>
    Public Class cCodePageRec
        Public m_eCodePage As eCodePageOption
        Public m_szDescription As String = String.Empty
        ''' <summary>
        ''' Chooses the second byte of PrinterSendArray: 117 when True, 116 when False.
        ''' </summary>
        Public m_bExtendedType As Boolean
        ''' <summary>
        ''' Number sent to the printer; the None entry uses -1, which makes both send-array
        ''' properties return Nothing.
        ''' </summary>
        Public m_iCodePageID As Integer
        ''' <summary>
        ''' Non-zero only for the 720, 864, 1118 and 1256 entries the constructor adds; 0 for every
        ''' other entry.
        ''' </summary>
        Public m_iPCCodePageID As Integer
        ''' <summary>
        ''' True only for the four Arabic entries the constructor adds.
        ''' </summary>
        Public m_bReverseChars As Boolean

        Public Sub New(ByVal eCodePage As eCodePageOption, ByVal szDesc As String, ByVal bExtended As Boolean, ByVal iRealCodePageID As Integer, ByVal iPCCodePageID As Integer, ByVal bReverseChars As Boolean)
            m_eCodePage = eCodePage
            m_szDescription = szDesc
            m_bExtendedType = bExtended
            m_iCodePageID = iRealCodePageID
            m_iPCCodePageID = iPCCodePageID
            m_bReverseChars = bReverseChars
        End Sub

        ''' <summary>
        ''' Returns three bytes: 27, then 117 or 116 chosen by m_bExtendedType, then the code page
        ''' number. Example: PC864 (id 37, not extended) gives 27, 116, 37, and extended ARABIC
        ''' (1256) with id 50 gives 27, 117, 50. CByte would throw above 255, but every table entry
        ''' uses 0 to 50.
        ''' </summary>
        Public ReadOnly Property PrinterSendArray As System.Array
            Get
                If m_iCodePageID > -1 Then
                    Dim arr(2) As Byte
                    If m_bExtendedType Then
                        arr(0) = 27
                        arr(1) = 117
                        arr(2) = CByte(m_iCodePageID)
                    Else
                        arr(0) = 27
                        arr(1) = 116
                        arr(2) = CByte(m_iCodePageID)
                    End If
                    Return arr
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns the same four fixed bytes for every entry whose id is 0 or more, so the chosen
        ''' page does not change the sequence. Only the None entry (-1) gives Nothing.
        ''' </summary>
        Public ReadOnly Property PrinterSendArray_Star As System.Array
            Get
                If m_iCodePageID > -1 Then
                    Return New Byte() {27, CByte(29), CByte(116), CByte(1)}
                Else
                    Return Nothing
                End If
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Values are implicit and follow declaration order (Euro 0, USA 14, ENGLISH_437 15, None 35),
    ''' so inserting or reordering members changes the integer behind each name. InitCodePageCombo
    ''' stores that integer as ItemData. The default value 0 is Euro, not None.
    ''' </summary>
    Public Enum eCodePageOption
        Euro
        Katakana
        Multilingual
        Portuguese
        CanadianFrench
        Nordic
        Italy
        Spain1
        Japan
        Norway
        Denmark2
        Spain2
        LatinAmerica
        Korea
        USA
        'Star Printer defs
        ENGLISH_437
        LATIN1_850
        BRAZILIAN_860
        LITHUANIAN_860
        LATIN2_852
        POLISH
        TURKISH_857
        BALTIC_775
        BULGARIAN_856
        RUSSIAN_866
        LATVIAN
        GREEK_737
        HEBREW_862
        WESTERN_1252
        CE_1250
        TURKISH_1254
        BALTIC_1257
        CYRILLIC_1251
        GREEK_1253
        HEBREW_1255
        None
        WPC1252
        Cyrillic2
        Latin2
        Arabic_PC864
        Arabic_WPC1256
        Arabic_PC720
        Thai_KU42
        Thai_TIS11
        THAI_TIS18
        VIENTAMESE_TCVN3a
        VIENTAMESE_TCVN3b
        BALTIC_WPC775
        HEBREW_PC862
        LATIN2_ISO8859_2
        ICELANDIC_PC861
        CYRILLIC_PC855
        GREEK_PC869
        Arabic_WPC1256_b
        'There are 10 character sets available on the SRP-E302
        Latin9_IOS8859_15
        Farci_PC1098
        Lithuanian_PC1118
        Lithuanian_PC1119
        Ukranian_PC1125
        Latin2_WPC1250
        Cyrillic_WPC1251
        Greek_WPC1253
        Turkish_WPC1254
        Hebrew_WPC1255
    End Enum

    ''' <summary>
    ''' InitCommsType offers only eTCPIP to eWindows (1 to 6), never eUnknown or ePOSNet.
    ''' PrintProgram prints these member names as they stand, for example eRS232.
    ''' </summary>
    Public Enum eNumCommsType As Integer
        eUnknown = 0
        eTCPIP = 1
        eRS232 = 2
        eUSB = 3
        eLPT = 4
        eOPOS = 5
        eWindows = 6
        ePOSNet = 7
    End Enum

    ''' <summary>
    ''' InitBackupType stores these as plain integers, so the explicit values are what combos and
    ''' records exchange.
    ''' </summary>
    Public Enum eNumBackupMethod As Integer
        eNone = 0
        eLocalReceipt = 1
        eOtherPrinter = 2
    End Enum

    ''' <summary>
    ''' Values are explicit, so reordering members does not change their numbers, and 11 is not
    ''' assigned. InitPrinterModels does not offer eTextFile, eTextInJournal, eVx670,
    ''' eIngenico_iwl250 or eVerifoneT650p.
    ''' </summary>
    Public Enum eNumPrinterModels As Integer
        eNone = 0
        eCBM1000 = 1
        eEpsonTmT88II = 2
        eEpsonU220b33Char = 3               'Slip
        eCTS2000 = 4
        eEpsonTML90 = 5                     '- X mode
        eTextFile = 6
        eEpsonH6000Receipt = 7                 'Slip/Receipt
        eEpsonH6000Slip = 8
        eEpsonTMT70 = 9
        eEpsonTMT88IV = 10
        eDPP250Belt = 12
        eTextInJournal = 13
        ePTBuiltInPrinter = 14
        eKP80B_USE = 15
        eODP200HII = 16
        eVx670 = 17
        eDPP350Belt = 18
        eIBMSuremark4610 = 19
        eCustomTG2480_80mm = 20
        eEpsonTMT70II = 21
        eSam4S = 22
        eEpsonTMT88IV57mm = 23
        eStarSp700 = 24
        eOrientBTPR580II = 25
        eStarTSP650 = 26
        eIngenico_iwl250 = 27
        eKroy4452Label = 28
        eZebraTTP2030 = 29
        eEpsonTMP80 = 30
        eZebraKR403 = 31
        eBIXOLON_SRP_275III = 32
        eXPRINTER_XP_E260M = 33
        eVerifoneT650p = 34

    End Enum

    ''' <summary>
    ''' Implicit values make DSRHolding 0 and None 1, so an integer 0 maps to DSRHolding.
    ''' InitHandshakeCombo still lists None first.
    ''' </summary>
    Public Enum eHandShake As Integer
        DSRHolding
        None
        XOnXOff
        RequestToSend
        RequestToSendXOnXOff
        CTSHolding
    End Enum

    ''' <summary>
    ''' Shared column list for PrinterNetwork, built once by the first constructor and returned by
    ''' FieldInfo for every instance.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    ''' <summary>
    ''' Shared index list; index 1, on PrinterNo, supplies PrintProgram's sort column.
    ''' </summary>
    Private Shared m_CollIndexes As cCollection

    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return (m_CollIndexes)
        End Get
    End Property

    Public Overrides ReadOnly Property ProgramInfo() As cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property

    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return (m_FieldInfo)
        End Get
    End Property

    ''' <summary>
    ''' Sets the table name for each instance, then fills each shared collection only while it is
    ''' still Nothing, so the lists are built once per process. GetCodePageRec and InitCodePageCombo
    ''' therefore depend on at least one instance having been created.
    ''' </summary>
    Public Sub New()
        TableName = "PrinterNetwork"
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.ePrinterNetwork, "Printer Network", "frmPrinterNetwork", 0, True, _
            False, True, True, False, True, True, False, String.Empty, True, String.Empty)
        End If

        If m_arrCodePages Is Nothing Then
            m_arrCodePages = New ArrayList
            ' None comes first so it heads the code page combo; its id of -1 makes both send-array
            ' properties return Nothing.
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.None, "None", False, -1, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.USA, "Page 0 [PC437 (U.S.A., Standard Europe)]", False, 0, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.Katakana, "Page 1 [Katakana]", False, 1, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.Multilingual, "Page 2 [PC850 (Multilingual)]", False, 2, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.Portuguese, "Page 3 [PC860 (Portuguese)]", False, 3, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.CanadianFrench, "Page 4 [PC863 (Canadian-French)]", False, 4, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.Nordic, "Page 5 [PC865 (Nordic)]", False, 5, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.Italy, "Page 6 [Simplified Kanji, Hirakana]", False, 6, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.Spain1, "Page 7 [Simplified Kanji]", False, 7, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.Japan, "Page 8 [Simplified Kanji]", False, 8, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.Norway, "Page 9 [Norway]", False, 9, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.Denmark2, "Page 10 [Denmark2]", False, 10, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.Spain2, "Page 11 [Spain2]", False, 11, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.LatinAmerica, "Page 12 [Latin America]", False, 12, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.Korea, "Page 13 [Korea]", False, 13, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.WPC1252, "Page 16 [WPC1252]", False, 16, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.Cyrillic2, "Page 17 [PC866 (Cyrillic #2)]", False, 17, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.Latin2, "Page 18 [PC852 (Latin 2)]", False, 18, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.Euro, "Page 19 [PC858 (Euro)]", False, 19, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.Thai_KU42, "Page 20 [KU42 (Thai)]", False, 20, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.Thai_TIS11, "Page 21 [TIS11 (Thai)]", False, 21, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.THAI_TIS18, "Page 26 [TIS8 (Thai)]", False, 26, 0, False))

            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.VIENTAMESE_TCVN3a, "Page 30 [TCVN-3 (Vietnamese)]", False, 30, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.VIENTAMESE_TCVN3b, "Page 31 [TCVN-3 (Vietnamese)]", False, 31, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.Arabic_PC720, "Page 32 [PC720 (Arabic)]", False, 32, 720, True))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.BALTIC_WPC775, "Page 33 [WPC775 (Baltic Rim)]", False, 33, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.CYRILLIC_PC855, "Page 34 [PC855 (Cyrillic)]", False, 34, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.ICELANDIC_PC861, "Page 35 [PC861 (Icelandic)]", False, 35, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.HEBREW_PC862, "Page 36 [PC862 (Hebrew)]", False, 36, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.Arabic_PC864, "Page 37 [PC864 (Arabic)]", False, 37, 864, True))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.GREEK_PC869, "Page 38 [PC869 (Greek)]", False, 38, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.LATIN2_ISO8859_2, "Page 39 [ISO8859-2 (Latin2)]", False, 39, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.Latin9_IOS8859_15, "Page 40 [IOS8859-15 (Latin9)]", False, 40, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.Farci_PC1098, "Page 41 [PC1098 (Farci)]", False, 41, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.Lithuanian_PC1118, "Page 42 [PC1118 (Lithuanian)]", False, 42, 1118, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.Lithuanian_PC1119, "Page 43 [PC1119 (Lithuanian)]", False, 43, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.Ukranian_PC1125, "Page 44 [PC1125 (Ukranian)]", False, 44, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.Latin2_WPC1250, "Page 45 [WPC1250 (Latin 2)]", False, 45, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.Cyrillic_WPC1251, "Page 46 [WPC1251 (Cyrillic)]", False, 46, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.Greek_WPC1253, "Page 47 [WPC1253 (Greek)]", False, 47, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.Turkish_WPC1254, "Page 48 [WPC1254 (Turkish)]", False, 48, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.Hebrew_WPC1255, "Page 49 [WPC1255 (Hebrew)]", False, 49, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.Arabic_WPC1256_b, "Page 50 [ARABIC (1256)]", False, 50, 1256, True))

            ' This block sets m_bExtendedType, so ids 0 to 19 overlap the non-extended pages above
            ' but go out with 117 rather than 116 as the second byte.
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.ENGLISH_437, "ENGLISH (437)", True, 0, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.LATIN1_850, "LATIN (850)", True, 1, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.BRAZILIAN_860, "BRAZILIAN (860)", True, 2, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.LITHUANIAN_860, "LITHUANIAN (860)", True, 3, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.LATIN2_852, "LATIN2 (852)", True, 4, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.POLISH, "POLISH", True, 5, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.TURKISH_857, "TURKISH (857)", True, 6, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.BALTIC_775, "BALTIC (775)", True, 7, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.BULGARIAN_856, "BULGARIAN (856)", True, 8, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.RUSSIAN_866, "RUSSIAN (866)", True, 9, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.LATVIAN, "LATVIAN", True, 10, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.GREEK_737, "GREEK (737)", True, 11, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.HEBREW_862, "HEBREW (862)", True, 12, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.WESTERN_1252, "WESTERN (1252)", True, 13, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.CE_1250, "CE (1250)", True, 14, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.TURKISH_1254, "TURKISH (1254)", True, 15, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.BALTIC_1257, "BALTIC (1257)", True, 16, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.CYRILLIC_1251, "CYRILLIC (1251)", True, 17, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.GREEK_1253, "GREEK (1253)", True, 18, 0, False))
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.HEBREW_1255, "HEBREW (1255)", True, 19, 0, False))
            ' Extended like the block above but with id 50, and it shares its description text
            ' with Arabic_WPC1256_b, which is not extended.
            m_arrCodePages.Add(New cCodePageRec(eCodePageOption.Arabic_WPC1256, "ARABIC (1256)", True, 50, 1256, True))

        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            ' ID is the key field, but the cache, the combos and index 1 all identify a printer by
            ' PrinterNo.
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("PrinterNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "PrinterNo")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 50, False, "Description")
            AddField("ModelNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ModelNo")
            AddField("CommsType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "CommsType")
            AddField("AttachedToECR", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "AttachedToECR")

            AddField("IPAddress", cFieldInfo.enumdbFieldType.StringField, 0, 16, False, "IPAddress")
            AddField("CommPort", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "CommPort")
            AddField("BaudRate", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "BaudRate")
            AddField("BackupMethod", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "BackupMethod")
            AddField("BackupPrinterNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "BackupPrinterNo")
            ' Flag field whose positions are labelled by InitFlagDescriptions.
            AddField("PrinterFlags1", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "PrinterFlags1")

            AddField("USBPort", cFieldInfo.enumdbFieldType.StringField, 0, 60, False, "UsbPort")

            AddField("FeedLines", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "FeedLines")

            AddField("CodePageOption", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "CodePageOption")
            AddField("HandShake", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "HandShake")
            AddField("TimeOut", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "TimeOut")

            AddField("OPOSPort", cFieldInfo.enumdbFieldType.StringField, 0, 22, False, "OPOSPort")
            AddField("WindowsPort", cFieldInfo.enumdbFieldType.StringField, 0, 35, False, "WindowsPort")
            AddField("USBPortNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "USBPortNo")
            AddField("PrinterType", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "PrinterType")
            AddField("LabelSize", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "LabelSize")

        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection

            Dim bDescending As Boolean = False

            ' One-element array, so index 1 sorts on PrinterNo alone, ascending because
            ' bDescending is False.
            Dim arrIndexFields(0) As String
            arrIndexFields(0) = "PrinterNo"


            AddIndex(1, arrIndexFields, bDescending)

        End If

    End Sub

    ''' <summary>
    ''' Returns the first record with this enum value, or Nothing. Every enum member has exactly one
    ''' table entry, so Nothing comes back only for an integer outside the enum. Needs a constructed
    ''' cPrinters first, because m_arrCodePages is Nothing until then and For Each over Nothing
    ''' throws.
    ''' </summary>
    Public Shared Function GetCodePageRec(ByVal eCodePage As eCodePageOption) As cCodePageRec
        For Each objRec As cCodePageRec In m_arrCodePages
            If objRec.m_eCodePage = eCodePage Then
                Return objRec
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Single-column combo whose ItemData carries cPrintersRec.eNumLabelSize values, with Default
    ''' listed first.
    ''' </summary>
    Public Shared Sub InitLabelSize(ByVal comCombo As ComboBoxEx)
        comCombo.Items.Clear()

        comCombo.AddCol(1, 550)

        Dim objItem As New ComboBoxExItem()
        objItem(1) = "Default"
        objItem.ItemData = cPrintersRec.eNumLabelSize.eNONE
        comCombo.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "380mm x 250mm"
        objItem.ItemData = cPrintersRec.eNumLabelSize.e380mmx250mm
        comCombo.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "500mm x 300mm"
        objItem.ItemData = cPrintersRec.eNumLabelSize.e500mmx300mm
        comCombo.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "570mm x 190mm"
        objItem.ItemData = cPrintersRec.eNumLabelSize.e570mmx190mm
        comCombo.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "240mm x 120mm"
        objItem.ItemData = cPrintersRec.eNumLabelSize.e240mmx120mm
        comCombo.Items.Add(objItem)

    End Sub

    ''' <summary>
    ''' Column 1 shows the number and column 2 the name; for each row the displayed number equals
    ''' the eNumCommsType value in ItemData.
    ''' </summary>
    Public Shared Sub InitCommsType(ByVal comCommsType As ComboBoxEx)
        comCommsType.Items.Clear()

        comCommsType.AddCol(1, 20)
        comCommsType.AddCol(2, 350)

        Dim objItem As New ComboBoxExItem()
        objItem(1) = "1"
        objItem(2) = "TCP/IP"
        objItem.ItemData = cPrinters.eNumCommsType.eTCPIP
        comCommsType.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "2"
        objItem(2) = "RS232"
        objItem.ItemData = cPrinters.eNumCommsType.eRS232
        comCommsType.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "3"
        objItem(2) = "USB"
        objItem.ItemData = cPrinters.eNumCommsType.eUSB
        comCommsType.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "4"
        objItem(2) = "LPT"
        objItem.ItemData = cPrinters.eNumCommsType.eLPT
        comCommsType.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "5"
        objItem(2) = "OPOS"
        objItem.ItemData = cPrinters.eNumCommsType.eOPOS
        comCommsType.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "6"
        objItem(2) = "Windows"
        objItem.ItemData = cPrinters.eNumCommsType.eWindows
        comCommsType.Items.Add(objItem)

    End Sub

    ''' <summary>
    ''' ItemData is stored as Integer through CInt, where most other fillers assign the enum
    ''' directly.
    ''' </summary>
    Public Shared Sub InitBackupType(ByVal comBackupType As ComboBoxEx)
        comBackupType.Items.Clear()

        comBackupType.AddCol(1, 250)

        Dim objItem As New ComboBoxExItem()
        objItem(1) = "No Backup"
        objItem.ItemData = CInt(cPrinters.eNumBackupMethod.eNone)
        comBackupType.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "Local Receipt"
        objItem.ItemData = CInt(cPrinters.eNumBackupMethod.eLocalReceipt)
        comBackupType.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "Other Printer"
        objItem.ItemData = CInt(cPrinters.eNumBackupMethod.eOtherPrinter)
        comBackupType.Items.Add(objItem)

    End Sub

    ''' <summary>
    ''' Lists every code page in table order, with ItemData set to the enum's integer widened to
    ''' Long; no columns are added here. The shared table is already built, because the constructor
    ''' has run for Me.
    ''' </summary>
    Public Sub InitCodePageCombo(ByRef objCombo As ComboBoxEx)
        objCombo.Items.Clear()
        For Each objRec As cCodePageRec In m_arrCodePages
            objCombo.Items.Add(New ComboBoxExItem(objRec.m_szDescription, CLng(CInt(objRec.m_eCodePage))))
        Next
    End Sub

    ''' <summary>
    ''' Writes a title line, a blank line, a three-column header with an underline, then one row per
    ''' printer in index-1 order and a closing blank line. Returns True in every case, including
    ''' when there is no report view or the query fails.
    ''' </summary>
    Public Overrides Function PrintProgram(ByVal objReportView As ReportView, ByVal objProg As cRecordset.cProgInfo, ByVal objThisEcr As cECRRec) As Boolean

        If objReportView Is Nothing Then Return True

        ' One record object is refilled for every row rather than created per row; each row's
        ' values are copied into Line before the next InitFromDatabase.
        Dim objRec As cPrintersRec = New cPrintersRec
        Dim Line() As String
        Dim bLineTypes(2) As Boolean

        bLineTypes(0) = True
        bLineTypes(1) = True
        bLineTypes(2) = True

        ReDim Line(0)

        objReportView.ClearCols()
        objReportView.ColInfo(1, New ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))

        Line(0) = objProg.Description & " Program"

        objReportView.AddLine(Line, String.Empty, 12, FontStyle.Bold, Color.Empty, ReportViewLine.enumPrinterLineTypes.eOn2Bar_LargeTxt, False)

        objReportView.AddLine(Nothing, String.Empty, 8, FontStyle.Regular, Color.Empty, ReportViewLine.enumPrinterLineTypes.eEnter, False)

        objReportView.ClearCols()
        objReportView.ColInfo(1, New ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))
        objReportView.ColInfo(2, New ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))
        objReportView.ColInfo(3, New ReportViewCol(-1, 0, StringAlignment.Far, 8, cGlobalOptions.GetOption.m_ReportFontName))

        ReDim Line(2)
        Line(0) = "No."
        Line(1) = "Description"
        Line(2) = "Comms"

        objReportView.AddLine(Line, String.Empty, -1, FontStyle.Bold, Color.Empty, ReportViewLine.enumPrinterLineTypes.eEnter, False)
        objReportView.AddUnderLine(bLineTypes, String.Empty, 0, FontStyle.Bold, True)

        ' The ORDER BY column comes from index 1, so changing that index's first field changes the
        ' report order.
        Dim arrFields As String() = GetIndexFields(1)

        If Me.Open("Select * From " & TableName & " Order By " & arrFields(0), True) Then

            While Not EOF
                objRec.InitFromDatabase(Me)
                ReDim Line(2)
                Line(0) = CStr(objRec.m_lPrinterNo)
                Line(1) = objRec.Description
                ' Enum ToString gives the member name, so 1 prints as eTCPIP, and a number with no
                ' member prints as digits.
                Line(2) = objRec.m_eCommsType.ToString

                objReportView.AddLine(Line, String.Empty, -1, FontStyle.Regular, Color.Empty, ReportViewLine.enumPrinterLineTypes.eEnter, False)

                MoveNext()
            End While


            objReportView.AddLine(Nothing, String.Empty, 8, FontStyle.Regular, Color.Empty, ReportViewLine.enumPrinterLineTypes.eEnter, False)

            ' Widths are calculated only once all rows have been added.
            objReportView.autoCalcWidths()
        End If
        ' Close runs whether or not Open succeeded.
        Me.Close()
        Return True
    End Function

    ''' <summary>
    ''' Only PrinterFlags1 has labels, and any other field name leaves the control with its
    ''' descriptions cleared. Positions 1 and 4 are labelled as not used but keep their slots, so
    ''' the later flags stay at the same positions.
    ''' </summary>
    Public Sub InitFlagDescriptions(ByVal szField As String, ByVal objControl As FlagsControl)
        objControl.ClearFlagDescriptions()

        Select Case szField

            Case "PrinterFlags1"
                objControl.FlagText(1) = "NOT USED"
                objControl.FlagText(2) = "Auto Backup Redirect"
                objControl.FlagText(3) = "Dont Send Graphic Logo"
                objControl.FlagText(4) = "NOT USED - Moved To KP Options"
                objControl.FlagText(5) = "Get Printer Status"
                objControl.FlagText(6) = "Disable KP Redirect"
                objControl.FlagText(7) = "Grouped Condiments On Label"
                objControl.FlagText(8) = "Print Barcode On Label"
                objControl.FlagText(9) = "Cut After Each Item"
        End Select

    End Sub

    ''' <summary>
    ''' Converts the string from CacheKey back to Integer, because the cache is keyed by Integer and
    ''' a String would never match. Example: "7" removes printer 7. An empty or Nothing key, or an
    ''' unbuilt cache, does nothing; a non-numeric key makes CInt throw.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If szKey IsNot Nothing AndAlso szKey.Length > 0 AndAlso m_Cache IsNot Nothing Then
            Dim iKey As Integer = CInt(szKey)
            If m_Cache.Contains(iKey) Then
                m_Cache.Remove(iKey)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Current row's PrinterNo as text; RemoveCacheRec parses it back into an Integer key.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey As String
        Get
            Return CStr(Me.Fields("PrinterNo"))
        End Get
    End Property

    ''' <summary>
    ''' Adds or refreshes the entry for the recordset's current row, which must be positioned on a
    ''' row. An existing cPrintersRec is refilled in place rather than replaced, so the same
    ''' instance stays in the table for anyone already holding it.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim objRec As cPrintersRec = Nothing
        Dim iKey As Integer = CInt(Me.Fields("PrinterNo"))

        If m_Cache Is Nothing Then m_Cache = New Hashtable
        If m_Cache IsNot Nothing Then
            If m_Cache.ContainsKey(iKey) Then
                objRec = CType(m_Cache.Item(iKey), cPrintersRec)
            Else
                objRec = New cPrintersRec
                m_Cache.Add(iKey, objRec)
            End If
            objRec.InitFromDatabase(Me)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the whole cache from the table in PrinterNo order, calling UpdateCache on each row
    ''' before MoveNext. If Open fails, the table is left empty but not Nothing, so FindCache and
    ''' GetCache will not load it again until Cache is called.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If

        If Me.Open("Select * from PrinterNetwork order by PrinterNo", True) Then
            Do While Not Me.EOF
                UpdateCache()
                Me.MoveNext()
            Loop
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Loads the cache on first use, then looks up by printer number; despite its name, iOffset is
    ''' a PrinterNo, not a position. Returns Nothing when no cached printer has that number.
    ''' </summary>
    Public Function FindCache(ByVal iOffset As Integer) As cPrintersRec
        If m_Cache Is Nothing Then Cache()

        If m_Cache.ContainsKey(iOffset) Then
            Return CType(m_Cache.Item(iOffset), cPrintersRec)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the same codes as InitKPMappingsCombo: 0 is not mapped, -1 is the local receipt, and
    ''' any other number is looked up in the cache. A number with no cached printer, such as 5 when
    ''' there is no printer 5, is also reported as not mapped.
    ''' </summary>
    Public Function GetKPMappingDesc(ByVal iKPNo As Integer) As String
        If iKPNo = 0 Then Return "<NOT MAPPED>"

        Select Case iKPNo
            Case -1
                Return "Local Receipt"
            Case Else
                Dim objPrint As cPrintersRec = FindCache(iKPNo)
                If objPrint Is Nothing Then
                    Return ("<NOT MAPPED>")
                Else
                    Return objPrint.Description
                End If
        End Select
    End Function

    ''' <summary>
    ''' Returns a shallow copy. Callers may add or remove keys without touching the shared cache,
    ''' but the cPrintersRec values are the same objects, so changing one changes the cached record.
    ''' </summary>
    Public Function GetCache() As Hashtable
        If m_Cache Is Nothing Then Cache()
        If m_Cache IsNot Nothing Then Return CType(m_Cache.Clone(), Hashtable)
        Return Nothing
    End Function

    ''' <summary>
    ''' Single column; None is listed first even though its enum value is 1.
    ''' </summary>
    Public Sub InitHandshakeCombo(ByRef objCombo As ComboBoxEx)
        objCombo.Items.Clear()

        objCombo.AddCol(1, 500)

        Dim objItem As New ComboBoxExItem()
        objItem(1) = "None"
        objItem.ItemData = eHandShake.None
        objCombo.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "DSR Holding"
        objItem.ItemData = eHandShake.DSRHolding
        objCombo.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "CTS Holding"
        objItem.ItemData = eHandShake.CTSHolding
        objCombo.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "XOn/XOff"
        objItem.ItemData = eHandShake.XOnXOff
        objCombo.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "RequestToSend"
        objItem.ItemData = eHandShake.RequestToSend
        objCombo.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "RequestToSend XOn/XOff"
        objItem.ItemData = eHandShake.RequestToSendXOnXOff
        objCombo.Items.Add(objItem)

    End Sub

    ''' <summary>
    ''' Three choices, with ItemData taken from cPrintersRec.eNumPrinterType.
    ''' </summary>
    Public Sub InitPrinterTypeCombo(ByRef objCombo As ComboBoxEx)
        objCombo.Items.Clear()

        objCombo.AddCol(1, 500)

        Dim objItem As New ComboBoxExItem
        objItem(1) = "None"
        objItem.ItemData = cPrintersRec.eNumPrinterType.eNone
        objCombo.Items.Add(objItem)

        objItem = New ComboBoxExItem
        objItem(1) = "Receipt Printer"
        objItem.ItemData = cPrintersRec.eNumPrinterType.eReceiptPrinter
        objCombo.Items.Add(objItem)

        objItem = New ComboBoxExItem
        objItem(1) = "Kitchen Printer"
        objItem.ItemData = cPrintersRec.eNumPrinterType.eKitchenPrinter
        objCombo.Items.Add(objItem)

    End Sub

    ''' <summary>
    ''' Display order is grouped by maker rather than by enum value, so the combo index cannot stand
    ''' for the model number; ItemData carries the eNumPrinterModels value.
    ''' </summary>
    Public Sub InitPrinterModels(ByRef comPrintModel As ComboBoxEx)
        comPrintModel.Items.Clear()


        comPrintModel.AddCol(1, 400)

        Dim objItem As New ComboBoxExItem()
        objItem(1) = "<<NONE>>"
        objItem.ItemData = cPrinters.eNumPrinterModels.eNone
        comPrintModel.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "CBM 1000"
        objItem.ItemData = cPrinters.eNumPrinterModels.eCBM1000
        comPrintModel.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "Epson TM-T88II"
        objItem.ItemData = cPrinters.eNumPrinterModels.eEpsonTmT88II
        comPrintModel.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "Epson U220b"
        objItem.ItemData = cPrinters.eNumPrinterModels.eEpsonU220b33Char
        comPrintModel.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "CT-S2000"
        objItem.ItemData = cPrinters.eNumPrinterModels.eCTS2000
        comPrintModel.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "DPP 250 Belt"
        objItem.ItemData = cPrinters.eNumPrinterModels.eDPP250Belt
        comPrintModel.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "DPP 350 Belt"
        objItem.ItemData = cPrinters.eNumPrinterModels.eDPP350Belt
        comPrintModel.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "IBM Suremark 4610"
        objItem.ItemData = cPrinters.eNumPrinterModels.eIBMSuremark4610

        comPrintModel.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "Epson TM-L90"
        objItem.ItemData = cPrinters.eNumPrinterModels.eEpsonTML90

        comPrintModel.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "Epson H6000 Receipt"
        objItem.ItemData = cPrinters.eNumPrinterModels.eEpsonH6000Receipt

        comPrintModel.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "Epson H6000 Slip"
        objItem.ItemData = cPrinters.eNumPrinterModels.eEpsonH6000Slip

        comPrintModel.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "Epson TM-T70"
        objItem.ItemData = cPrinters.eNumPrinterModels.eEpsonTMT70

        comPrintModel.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "Epson TM-T70II"
        objItem.ItemData = cPrinters.eNumPrinterModels.eEpsonTMT70II
        comPrintModel.Items.Add(objItem)


        objItem = New ComboBoxExItem()
        objItem(1) = "Epson TM-T88IV"
        objItem.ItemData = cPrinters.eNumPrinterModels.eEpsonTMT88IV
        comPrintModel.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "Epson TM-P80"
        objItem.ItemData = cPrinters.eNumPrinterModels.eEpsonTMP80
        comPrintModel.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "Epson TM-T88IV 57mm"
        objItem.ItemData = cPrinters.eNumPrinterModels.eEpsonTMT88IV57mm
        comPrintModel.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "PartnerTeq Integrated"
        objItem.ItemData = cPrinters.eNumPrinterModels.ePTBuiltInPrinter
        comPrintModel.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "ODP 200 H-II"
        objItem.ItemData = cPrinters.eNumPrinterModels.eODP200HII
        comPrintModel.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "Custom TG2480 80mm"
        objItem.ItemData = cPrinters.eNumPrinterModels.eCustomTG2480_80mm
        comPrintModel.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "Sam 4S"
        objItem.ItemData = cPrinters.eNumPrinterModels.eSam4S
        comPrintModel.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "Star SP700"
        objItem.ItemData = cPrinters.eNumPrinterModels.eStarSp700
        comPrintModel.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "Star TSP650 "
        objItem.ItemData = cPrinters.eNumPrinterModels.eStarTSP650
        comPrintModel.Items.Add(objItem)


        objItem = New ComboBoxExItem()
        objItem(1) = "Orient BTP-R580 II"
        objItem.ItemData = cPrinters.eNumPrinterModels.eOrientBTPR580II
        comPrintModel.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "Kroy K4452"
        objItem.ItemData = cPrinters.eNumPrinterModels.eKroy4452Label
        comPrintModel.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "Zebra TTP 2030"
        objItem.ItemData = cPrinters.eNumPrinterModels.eZebraTTP2030
        comPrintModel.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "Zebra KR403"
        objItem.ItemData = cPrinters.eNumPrinterModels.eZebraKR403
        comPrintModel.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "KP80B-USE"
        objItem.ItemData = cPrinters.eNumPrinterModels.eKP80B_USE
        comPrintModel.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "BIXOLON KP"
        objItem.ItemData = cPrinters.eNumPrinterModels.eBIXOLON_SRP_275III
        comPrintModel.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = "XPrinter E260M"
        objItem.ItemData = cPrinters.eNumPrinterModels.eXPRINTER_XP_E260M
        comPrintModel.Items.Add(objItem)

    End Sub

    ''' <summary>
    ''' Queries the table once, then fills each of the sixteen combos with the same printer items,
    ''' skipping any argument that is Nothing. Each combo gets an optional -1 entry, an optional 0
    ''' entry, then printers with PrinterNo above 0. Both text arguments must not be Nothing,
    ''' because their Length is read.
    ''' </summary>
    Public Sub InitPrinterCombos(ByVal objCom1 As ComboBoxEx, _
    ByVal objCom2 As ComboBoxEx, _
    ByVal objCom3 As ComboBoxEx, _
    ByVal objCom4 As ComboBoxEx, _
    ByVal objCom5 As ComboBoxEx, _
    ByVal objCom6 As ComboBoxEx, _
    ByVal objCom7 As ComboBoxEx, _
    ByVal objCom8 As ComboBoxEx, _
    ByVal objCom9 As ComboBoxEx, _
    ByVal objCom10 As ComboBoxEx, _
    ByVal objCom11 As ComboBoxEx, _
    ByVal objCom12 As ComboBoxEx, _
    ByVal objCom13 As ComboBoxEx, _
    ByVal objCom14 As ComboBoxEx, _
    ByVal objCom15 As ComboBoxEx, _
    ByVal objCom16 As ComboBoxEx, _
    ByVal szNoneText As String, _
    ByVal szMinusOneText As String)

        'Initialise multiple combos at one hit
        Dim arrCombos As New ArrayList
        ' Printers are gathered here first, so the query runs once rather than once per combo.
        Dim arrPrinters As New ArrayList

        arrCombos.Add(objCom1)
        arrCombos.Add(objCom2)
        arrCombos.Add(objCom3)
        arrCombos.Add(objCom4)
        arrCombos.Add(objCom5)
        arrCombos.Add(objCom6)
        arrCombos.Add(objCom7)
        arrCombos.Add(objCom8)
        arrCombos.Add(objCom9)
        arrCombos.Add(objCom10)
        arrCombos.Add(objCom11)
        arrCombos.Add(objCom12)
        arrCombos.Add(objCom13)
        arrCombos.Add(objCom14)
        arrCombos.Add(objCom15)
        arrCombos.Add(objCom16)

        'Read in Database into array

        Dim objItem As ComboBoxExItem

        'Now start the importing
        If Open("Select PrinterNo,Description From PrinterNetwork Order By PrinterNo", True) Then

            While Not EOF
                ' Rows with PrinterNo of 0 or below are left out, so 0 and -1 appear only as the
                ' special entries added further down.
                If Fields("PrinterNo") > 0 Then
                    objItem = New ComboBoxExItem
                    objItem(1) = Fields("PrinterNo")    'PrinterNo
                    objItem(2) = Fields("Description")    'Description (Name)
                    objItem.ItemData = Fields("PrinterNo")    'PrinterNo
                    arrPrinters.Add(objItem)
                End If
                Me.MoveNext()
            End While


        End If
        Me.Close()

        'Now create the combo
        For Each objCombo As ComboBoxEx In arrCombos
            If objCombo IsNot Nothing Then
                objCombo.BeginUpdate()
                objCombo.Items.Clear()

                objCombo.AddCol(1, 25)
                objCombo.AddCol(2, 400)

                ' The -1 entry is added before the 0 entry, so when both texts are given the
                ' minus-one choice is listed first; an empty text omits its entry.
                If szMinusOneText.Length > 0 Then
                    objItem = New ComboBoxExItem()
                    objItem(1) = String.Empty
                    objItem(2) = szMinusOneText
                    objItem.ItemData = -1

                    objCombo.Items.Add(objItem)
                End If

                If szNoneText.Length > 0 Then
                    objItem = New ComboBoxExItem()
                    objItem(1) = 0
                    objItem(2) = szNoneText
                    objItem.ItemData = 0

                    objCombo.Items.Add(objItem)
                End If

                ' The same item objects go into every combo rather than copies, so a change to one
                ' item shows in all of them.
                For Each objItem In arrPrinters
                    objCombo.Items.Add(objItem)
                Next objItem

                objCombo.EndUpdate()
            End If
        Next objCombo

    End Sub

    ''' <summary>
    ''' Fills sixteen kitchen-mapping combos the same way: &lt;NONE&gt; with 0, Local Receipt with
    ''' -1, then every printer. Unlike InitPrinterCombos, every argument must be non-Nothing, and
    ''' printers with PrinterNo of 0 or below are not filtered out. Each item object is shared by
    ''' all sixteen combos.
    ''' </summary>
    Public Sub InitKPMappingsCombo(ByRef comKpMap1 As ComboBoxEx, _
    ByRef comKpMap2 As ComboBoxEx, _
    ByRef comKpMap3 As ComboBoxEx, _
    ByRef comKpMap4 As ComboBoxEx, _
    ByRef comKpMap5 As ComboBoxEx, _
    ByRef comKpMap6 As ComboBoxEx, _
    ByRef comKpMap7 As ComboBoxEx, _
    ByRef comKpMap8 As ComboBoxEx, _
    ByRef comKpMap9 As ComboBoxEx, _
    ByRef comKpMap10 As ComboBoxEx, _
    ByRef comKpMap11 As ComboBoxEx, _
    ByRef comKpMap12 As ComboBoxEx, _
    ByRef comKpMap13 As ComboBoxEx, _
    ByRef comKpMap14 As ComboBoxEx, _
     ByRef comKpMap15 As ComboBoxEx, _
    ByRef comKpMap16 As ComboBoxEx)


        ' All combos enter update mode before any change and leave it only after the query has
        ' finished.
        comKpMap1.BeginUpdate()
        comKpMap2.BeginUpdate()
        comKpMap3.BeginUpdate()
        comKpMap4.BeginUpdate()
        comKpMap5.BeginUpdate()
        comKpMap6.BeginUpdate()
        comKpMap7.BeginUpdate()
        comKpMap8.BeginUpdate()
        comKpMap9.BeginUpdate()
        comKpMap10.BeginUpdate()
        comKpMap11.BeginUpdate()
        comKpMap12.BeginUpdate()
        comKpMap13.BeginUpdate()
        comKpMap14.BeginUpdate()
        comKpMap15.BeginUpdate()
        comKpMap16.BeginUpdate()

        comKpMap1.Items.Clear()
        comKpMap2.Items.Clear()
        comKpMap3.Items.Clear()
        comKpMap4.Items.Clear()
        comKpMap5.Items.Clear()
        comKpMap6.Items.Clear()
        comKpMap7.Items.Clear()
        comKpMap8.Items.Clear()
        comKpMap9.Items.Clear()
        comKpMap10.Items.Clear()
        comKpMap11.Items.Clear()
        comKpMap12.Items.Clear()
        comKpMap13.Items.Clear()
        comKpMap14.Items.Clear()
        comKpMap15.Items.Clear()
        comKpMap16.Items.Clear()

        comKpMap1.AddCol(1, 25)
        comKpMap1.AddCol(2, 100)

        comKpMap2.AddCol(1, 25)
        comKpMap2.AddCol(2, 100)

        comKpMap3.AddCol(1, 25)
        comKpMap3.AddCol(2, 100)

        comKpMap4.AddCol(1, 25)
        comKpMap4.AddCol(2, 100)

        comKpMap5.AddCol(1, 25)
        comKpMap5.AddCol(2, 100)

        comKpMap6.AddCol(1, 25)
        comKpMap6.AddCol(2, 100)

        comKpMap7.AddCol(1, 25)
        comKpMap7.AddCol(2, 100)

        comKpMap8.AddCol(1, 25)
        comKpMap8.AddCol(2, 100)

        comKpMap9.AddCol(1, 25)
        comKpMap9.AddCol(2, 100)

        comKpMap10.AddCol(1, 25)
        comKpMap10.AddCol(2, 100)

        comKpMap11.AddCol(1, 25)
        comKpMap11.AddCol(2, 100)

        comKpMap12.AddCol(1, 25)
        comKpMap12.AddCol(2, 100)

        comKpMap13.AddCol(1, 25)
        comKpMap13.AddCol(2, 100)

        comKpMap14.AddCol(1, 25)
        comKpMap14.AddCol(2, 100)

        comKpMap15.AddCol(1, 25)
        comKpMap15.AddCol(2, 100)

        comKpMap16.AddCol(1, 25)
        comKpMap16.AddCol(2, 100)

        Dim objItem As New ComboBoxExItem()
        objItem(1) = 0
        objItem(2) = "<NONE>"
        objItem.ItemData = 0

        comKpMap1.Items.Add(objItem)
        comKpMap2.Items.Add(objItem)
        comKpMap3.Items.Add(objItem)
        comKpMap4.Items.Add(objItem)
        comKpMap5.Items.Add(objItem)
        comKpMap6.Items.Add(objItem)
        comKpMap7.Items.Add(objItem)
        comKpMap8.Items.Add(objItem)
        comKpMap9.Items.Add(objItem)
        comKpMap10.Items.Add(objItem)
        comKpMap11.Items.Add(objItem)
        comKpMap12.Items.Add(objItem)
        comKpMap13.Items.Add(objItem)
        comKpMap14.Items.Add(objItem)
        comKpMap15.Items.Add(objItem)
        comKpMap16.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = ""
        objItem(2) = "Local Receipt"
        objItem.ItemData = -1

        comKpMap1.Items.Add(objItem)
        comKpMap2.Items.Add(objItem)
        comKpMap3.Items.Add(objItem)
        comKpMap4.Items.Add(objItem)
        comKpMap5.Items.Add(objItem)
        comKpMap6.Items.Add(objItem)
        comKpMap7.Items.Add(objItem)
        comKpMap8.Items.Add(objItem)
        comKpMap9.Items.Add(objItem)
        comKpMap10.Items.Add(objItem)
        comKpMap11.Items.Add(objItem)
        comKpMap12.Items.Add(objItem)
        comKpMap13.Items.Add(objItem)
        comKpMap14.Items.Add(objItem)
        comKpMap15.Items.Add(objItem)
        comKpMap16.Items.Add(objItem)

        ' One item per row is built and added to each combo in turn, so the table is read only
        ' once.
        If Me.Open("Select PrinterNo,Description From PrinterNetwork Order By PrinterNo", True) Then

            While Not Me.EOF

                objItem = New ComboBoxExItem()
                objItem(1) = Me.Fields("PrinterNo")    'PrinterNo
                objItem(2) = Me.Fields("Description")    'Description (Name)
                objItem.ItemData = Me.Fields("PrinterNo")    'PrinterNo

                comKpMap1.Items.Add(objItem)
                comKpMap2.Items.Add(objItem)
                comKpMap3.Items.Add(objItem)
                comKpMap4.Items.Add(objItem)
                comKpMap5.Items.Add(objItem)
                comKpMap6.Items.Add(objItem)
                comKpMap7.Items.Add(objItem)
                comKpMap8.Items.Add(objItem)
                comKpMap9.Items.Add(objItem)
                comKpMap10.Items.Add(objItem)
                comKpMap11.Items.Add(objItem)
                comKpMap12.Items.Add(objItem)
                comKpMap13.Items.Add(objItem)
                comKpMap14.Items.Add(objItem)
                comKpMap15.Items.Add(objItem)
                comKpMap16.Items.Add(objItem)

                Me.MoveNext()
            End While


        End If
        Me.Close()

        comKpMap1.EndUpdate()
        comKpMap2.EndUpdate()
        comKpMap3.EndUpdate()
        comKpMap4.EndUpdate()
        comKpMap5.EndUpdate()
        comKpMap6.EndUpdate()
        comKpMap7.EndUpdate()
        comKpMap8.EndUpdate()
        comKpMap9.EndUpdate()
        comKpMap10.EndUpdate()
        comKpMap11.EndUpdate()
        comKpMap12.EndUpdate()
        comKpMap13.EndUpdate()
        comKpMap14.EndUpdate()
        comKpMap15.EndUpdate()
        comKpMap16.EndUpdate()
    End Sub

    ''' <summary>
    ''' Single-combo form of the method above with a wider description column, using the same 0 and
    ''' -1 codes and no PrinterNo filter.
    ''' </summary>
    Public Sub InitKPMappingsCombo(ByRef comKpMap1 As ComboBoxEx)

        comKpMap1.BeginUpdate()

        comKpMap1.Items.Clear()
        comKpMap1.AddCol(1, 25)
        comKpMap1.AddCol(2, 300)

        Dim objItem As New ComboBoxExItem()
        objItem(1) = 0
        objItem(2) = "<NONE>"
        objItem.ItemData = 0

        comKpMap1.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = ""
        objItem(2) = "Local Receipt"
        objItem.ItemData = -1

        comKpMap1.Items.Add(objItem)

        If Me.Open("Select PrinterNo,Description From PrinterNetwork Order By PrinterNo", True) Then

            While Not Me.EOF

                objItem = New ComboBoxExItem()
                objItem(1) = Me.Fields("PrinterNo")    'PrinterNo
                objItem(2) = Me.Fields("Description")    'Description (Name)
                objItem.ItemData = Me.Fields("PrinterNo")    'PrinterNo

                comKpMap1.Items.Add(objItem)

                Me.MoveNext()
            End While


        End If
        Me.Close()

        comKpMap1.EndUpdate()
    End Sub

    ''' <summary>
    ''' Fills one combo with an optional 0 entry and then every printer, reading values through
    ''' LongValue and StringValue rather than raw Fields. szNoneText must not be Nothing, and an
    ''' empty string omits the 0 entry. Rows are not filtered, so a printer numbered 0 would share
    ''' ItemData 0 with that entry.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As ComboBoxEx, ByVal szNoneText As String)
        objCombo.BeginUpdate()
        objCombo.Items.Clear()
        objCombo.AddCol(1, 25)
        objCombo.AddCol(2, 400)

        Dim objItem As ComboBoxExItem


        If szNoneText.Length > 0 Then

            objItem = New ComboBoxExItem()
            objItem(1) = 0
            objItem(2) = szNoneText
            objItem.ItemData = 0

            objCombo.Items.Add(objItem)
        End If

        If Me.Open("SELECT PrinterNo,Description FROM " & Me.TableName & " ORDER BY PrinterNo", True) Then
            While Not Me.EOF
                objItem = New ComboBoxExItem()
                objItem(1) = Me.LongValue("PrinterNo")
                objItem(2) = Me.StringValue("Description")
                objItem.ItemData = Me.LongValue("PrinterNo")

                objCombo.Items.Add(objItem)
                Me.MoveNext()
            End While
        End If

        Me.Close()
        objCombo.EndUpdate()
    End Sub

    ''' <summary>
    ''' Same steps as the ComboBoxEx overload, applied to a ComboBoxEx2.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As ComboBoxEx2, ByVal szNoneText As String)
        objCombo.BeginUpdate()
        objCombo.Items.Clear()
        objCombo.AddCol(1, 25)
        objCombo.AddCol(2, 400)

        Dim objItem As ComboBoxExItem


        If szNoneText.Length > 0 Then

            objItem = New ComboBoxExItem()
            objItem(1) = 0
            objItem(2) = szNoneText
            objItem.ItemData = 0

            objCombo.Items.Add(objItem)
        End If

        If Me.Open("SELECT PrinterNo,Description FROM " & Me.TableName & " ORDER BY PrinterNo", True) Then
            While Not Me.EOF
                objItem = New ComboBoxExItem()
                objItem(1) = Me.LongValue("PrinterNo")
                objItem(2) = Me.StringValue("Description")
                objItem.ItemData = Me.LongValue("PrinterNo")

                objCombo.Items.Add(objItem)
                Me.MoveNext()
            End While
        End If

        Me.Close()
        objCombo.EndUpdate()
    End Sub

    ''' <summary>
    ''' Three fixed choices come before the printers: -2 for no printing, -1 to use the last
    ''' terminal and 0 for the default printer. Here -1 means the last terminal rather than the
    ''' local receipt it means in the kitchen-mapping combos, so each combo's codes must be read on
    ''' their own terms.
    ''' </summary>
    Public Sub InitComboForBillManager(ByRef objCombo As ComboBoxEx)
        objCombo.BeginUpdate()
        objCombo.Items.Clear()
        objCombo.AddCol(1, 25)
        objCombo.AddCol(2, 400)

        Dim objItem As ComboBoxExItem

        objItem = New ComboBoxExItem()
        objItem(1) = ""
        objItem(2) = "No Printing"
        objItem.ItemData = -2

        objCombo.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = ""
        objItem(2) = "Use Last Terminal"
        objItem.ItemData = -1

        objCombo.Items.Add(objItem)

        objItem = New ComboBoxExItem()
        objItem(1) = ""
        objItem(2) = "Default Printer"
        objItem.ItemData = 0

        objCombo.Items.Add(objItem)

        If Me.Open("SELECT PrinterNo,Description FROM " & Me.TableName & " ORDER BY PrinterNo", True) Then
            While Not Me.EOF
                objItem = New ComboBoxExItem()
                objItem(1) = Me.LongValue("PrinterNo")
                objItem(2) = Me.StringValue("Description")
                objItem.ItemData = Me.LongValue("PrinterNo")

                objCombo.Items.Add(objItem)
                Me.MoveNext()
            End While
        End If

        Me.Close()
        objCombo.EndUpdate()
    End Sub

    ''' <summary>
    ''' Fills a caller's list with single-column items instead of a control, putting the description
    ''' in column 1 and PrinterNo in ItemData. The list is cleared first, and an empty szNoneText
    ''' omits the 0 entry.
    ''' </summary>
    Public Sub InitArray(ByRef arrItems As ArrayList, ByVal szNoneText As String)

        arrItems.Clear()

        Dim objItem As ComboBoxExItem

        'First initialise the None Choice?
        If szNoneText.Length > 0 Then
            objItem = New ComboBoxExItem()
            objItem(1) = szNoneText
            objItem.ItemData = 0

            arrItems.Add(objItem)

        End If

        If Me.Open("SELECT PrinterNo,Description FROM " & Me.TableName & " ORDER BY PrinterNo", True) Then
            While Not Me.EOF
                objItem = New ComboBoxExItem()
                objItem(1) = Me.StringValue("Description")
                objItem.ItemData = Me.LongValue("PrinterNo")

                arrItems.Add(objItem)
                Me.MoveNext()
            End While
        End If

        Me.Close()
    End Sub

    ''' <summary>
    ''' Lists printers for the program screen, placing the clause from MakeFilter between the table
    ''' name and ORDER BY. Only rows with PrinterNo above 0 get an item.
    ''' </summary>
    Public Overrides Sub InitProgramView(ByRef objView As RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)

        objView.ClearItems()
        Dim objItem As RoundedListview.RoundedListViewItem
        Dim szWhere As String = MakeFilter(szFilterField, szFilter)

        Dim szKey As String = "PrinterNo"
        Dim szSql As String = "SELECT PrinterNo,Description FROM " & Me.TableName & szWhere & " ORDER BY " & szKey

        If Me.Open(szSql, True) Then
            While Not Me.EOF
                If Me.Fields(szKey) > 0 Then
                    objItem = New RoundedListview.RoundedListViewItem()
                    objItem(1, 1) = Me.Fields(szKey)    'PrinterNo
                    objItem(2, 1) = Me.Fields("Description")    'Description (Name)
                    objItem.ItemData = Me.Fields(szKey)    'PrinterNo

                    objView.AddItem(objItem)
                End If
                Me.MoveNext()
            End While


            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Applies the same PrinterNo-above-0 filter as InitProgramView to a ListBoxEx, with no filter
    ''' clause; the list is cleared even when the query fails.
    ''' </summary>
    Public Sub InitListView(ByVal objView As ListBoxEx)
        objView.Items.Clear()

        Dim objItem As ListBoxEx.ListBoxExItem

        If Me.Open("SELECT PrinterNo,Description FROM " & Me.TableName & " ORDER BY PrinterNo", False) Then
            While Not Me.EOF

                If Me.Fields("PrinterNo") > 0 Then
                    objItem = New ListBoxEx.ListBoxExItem()
                    objItem(1, 1) = Me.Fields("PrinterNo")    'PrinterNo
                    objItem(2, 1) = Me.Fields("Description")    'Description (Name)
                    objItem.ItemData = Me.Fields("PrinterNo")    'PrinterNo

                    objView.Items.Add(objItem)
                End If
                Me.MoveNext()
            End While


            Me.Close()
        End If

    End Sub
End Class
