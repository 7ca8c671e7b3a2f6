''' <summary>
''' Parses a JSON text held as a string without building a tree, in two separate ways. Decode scans
''' it twice: the first pass registers every key whose value is not an object and records the dotted
''' path of its enclosing objects for each occurrence. The second pass cuts out each key's raw value
''' texts in document order, so the nth occurrence of every key forms record n. The getters read the
''' record chosen by a cursor that Decode sets to 1 and MoveNext advances until EOF, or they read
''' one occurrence by its object path. DecodeWithFields instead needs AddField calls first, starts a
''' new cRecordObject each time the first added field appears, and exposes the results through
''' RecordCount and GetRecord.
''' </summary>
Public Class cJSONDecoderEx

    ''' <summary>
    ''' Set once by the constructor and only read afterwards; the code below mixes 0-based indexing
    ''' with 1-based Mid positions on it.
    ''' </summary>
    Private m_szJSONString As String

    ''' <summary>
    ''' Filled by Decode and cleared at the start of each Decode: lowercase key name to its
    ''' cValueStruct, so every lookup ignores case.
    ''' </summary>
    Private m_arrValues As New Hashtable()
    ''' <summary>
    ''' Cursor record number, 1-based once Decode has run; each single-argument getter reads
    ''' occurrence m_iRecNo of its key.
    ''' </summary>
    Private m_iRecNo As Integer = 0
    ''' <summary>
    ''' Highest occurrence number found for any key in Decode's second pass; EOF turns true once the
    ''' cursor passes it.
    ''' </summary>
    Private m_iMaxRecPos As Integer = 0

    Public Sub New(szJSONString As String)
        m_szJSONString = szJSONString
    End Sub

    ''' <summary>
    ''' True only when the current record's text is "true" or "1", ignoring case; a missing key, a
    ''' lookup that throws or any other text gives False.
    ''' </summary>
    Public Function GetBoolean(szField As String) As Boolean

        If (m_arrValues.ContainsKey(szField.ToLower())) Then
            Dim values As cValueStruct = m_arrValues(szField.ToLower())
            Dim szValue As String
            Try
                szValue = values.GetValue(m_iRecNo)
            Catch ex As Exception
                szValue = String.Empty
            End Try

            If (szValue IsNot Nothing) Then
                Select Case szValue.ToLower()
                    Case "true", "1"
                        Return True
                End Select
            End If

        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the current record's raw value text, with string quotes already cut off by Decode;
    ''' the JSON literal null becomes empty, and so does a key Decode never registered.
    ''' </summary>
    Public Function GetString(szField As String) As String

        If (m_arrValues.ContainsKey(szField.ToLower())) Then
            Dim values As cValueStruct = m_arrValues(szField.ToLower())
            Dim szValue As String = values.GetValue(m_iRecNo)
            If (szValue = "null") Then
                szValue = String.Empty
            End If
            Return szValue
        End If

        Return String.Empty

    End Function

    ''' <summary>
    ''' Default property giving how many occurrences of the key the first pass recorded, each with
    ''' its own object path; 0 for an unknown key.
    ''' </summary>
    Default Public ReadOnly Property MaxObjects(ByVal szField As String) As Integer
        Get
            If (m_arrValues.ContainsKey(szField.ToLower())) Then
                Dim oValue As cValueStruct
                oValue = m_arrValues(szField.ToLower())
                Return oValue.ObjectCount
            End If

            Return 0
        End Get

    End Property

    ''' <summary>
    ''' Reads the occurrence whose recorded path equals szObject, ignoring case, e.g.
    ''' "order.items.2" for the second value of the key inside order.items; an unmatched path gives
    ''' empty text.
    ''' </summary>
    Public Function GetString(szField As String, szObject As String) As String

        If (m_arrValues.ContainsKey(szField.ToLower())) Then
            Dim values As cValueStruct = m_arrValues(szField.ToLower())

            Return CStr(values.GetValue(szField, szObject))
        End If

        Return String.Empty

    End Function

    ''' <summary>
    ''' Reads the current record through GetString and accepts two layouts; empty or unparseable
    ''' text leaves the default Date, midnight on 1 January of year 1.
    ''' </summary>
    Public Function GetDate(szField As String) As Date
        Dim szVal As String = Me.GetString(szField)
        Dim dtReturn As Date
        If (szVal.Length > 0) Then
            ' Milliseconds since 1 Jan 1970, then an optional "+hhmm" or "-hhmm" offset added as
            ' hours and minutes.
            If (szVal.StartsWith("\/Date(", StringComparison.Ordinal)) Then
                ' Date is in format \/Date(1285120800000+0100)\/
                Dim szNewVal As String = szVal
                szNewVal = szNewVal.Replace("\/Date(", String.Empty)
                szNewVal = szNewVal.Replace(")\/", String.Empty)
                Dim iPos As Integer = szNewVal.IndexOf("+")
                Dim iSign As Integer = 1
                If (iPos = -1) Then
                    ' A minus counts as the offset sign only after position 0, so "-1000" stays a
                    ' negative millisecond count with no offset, while "1000-0230" gives -2 hours
                    ' and -30 minutes.
                    iPos = szNewVal.LastIndexOf("-")
                    If (iPos > 0) Then
                        iSign = -1
                    Else
                        iPos = -1
                    End If
                End If
                Dim iHourOffset As Integer
                Dim iMinsOffset As Integer
                ' The epoch is built with an unspecified DateTimeKind, so the result carries no
                ' time zone.
                dtReturn = New Date(1970, 1, 1)
                If (iPos > -1) Then
                    ' For "1285120800000+0100" iPos is 13: the first 13 characters give the
                    ' milliseconds, and the text from 1-based position 15 gives "0100", so 1 hour
                    ' and 0 minutes.
                    Dim ittZeitpunct As Long = CLng(Mid(szNewVal, 1, iPos))
                    ' PadLeft turns a short offset such as "100" into "0100" before the two-digit
                    ' hour and minute are cut.
                    Dim szOffSetRaw As String = Mid(szNewVal, iPos + 2).PadLeft(4, "0"c)
                    iHourOffset = iSign * CInt(Mid(szOffSetRaw, 1, 2))
                    iMinsOffset = iSign * CInt(Mid(szOffSetRaw, 3, 2))
                    dtReturn = dtReturn.AddMilliseconds(ittZeitpunct)
                Else
                    dtReturn = dtReturn.AddMilliseconds(CLng(szNewVal))
                End If


                ' Without an offset, both offsets are still 0.
                dtReturn = dtReturn.AddHours(iHourOffset)
                dtReturn = dtReturn.AddMinutes(iMinsOffset)
            Else
                ' Format?: "2010-09-11 22:09:00.000"

                Dim szSplit() As String = szVal.Split(CChar(" "))

                Dim iYear, iMonth, iDay As Integer
                Dim iHour, iMin, iSec As Integer

                ' Anything but exactly one space leaves all six parts at 0.
                If (szSplit.Length = 2) Then
                    If (szSplit(0) IsNot Nothing) Then
                        Dim szSplitDate() As String = szSplit(0).Split(CChar("-"))
                        If (szSplitDate.Length = 3) Then
                            Try
                                ' A part that fails to convert ends the block early, leaving it
                                ' and any later parts at 0; CInt rounds a seconds part such as
                                ' "00.000" to 0.
                                iYear = CInt(szSplitDate(0))
                                iMonth = CInt(szSplitDate(1))
                                iDay = CInt(szSplitDate(2))
                            Catch ex As Exception

                            End Try
                        End If
                    End If

                    If (szSplit(1) IsNot Nothing) Then
                        Dim szSplitTime() As String = szSplit(1).Split(CChar(":"))
                        If (szSplitTime.Length = 3) Then
                            Try
                                iHour = CInt(szSplitTime(0))
                                iMin = CInt(szSplitTime(1))
                                iSec = CInt(szSplitTime(2))

                            Catch ex As Exception

                            End Try
                        End If
                    End If
                End If

                Try
                    ' A zero month or day, or any out-of-range part, makes the constructor throw;
                    ' the exception is swallowed and the default Date is returned.
                    dtReturn = New Date(iYear, iMonth, iDay, iHour, iMin, iSec)
                Catch ex As Exception

                End Try

            End If

        End If

        Return dtReturn
    End Function

    ''' <summary>
    ''' Converts the current record's text with CLng; text such as null or an empty string fails to
    ''' convert and gives 0, as does a missing key.
    ''' </summary>
    Public Function GetLong(szField As String) As Long
        If (m_arrValues.ContainsKey(szField.ToLower())) Then
            Dim values As cValueStruct = m_arrValues(szField.ToLower())

            Dim lValue As Long = 0
            Try
                lValue = CLng(values.GetValue(m_iRecNo))
            Catch ex As Exception
                lValue = 0
            End Try

            Return lValue
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Same conversion for the occurrence at path szObject; an unmatched path yields empty text,
    ''' which fails to convert and gives 0.
    ''' </summary>
    Public Function GetLong(szField As String, szObject As String) As Long

        If (m_arrValues.ContainsKey(szField.ToLower())) Then
            Dim values As cValueStruct = m_arrValues(szField.ToLower())

            Dim lValue As Long = 0
            Try
                lValue = CLng(values.GetValue(szField, szObject))
            Catch ex As Exception
                lValue = 0
            End Try

            Return lValue
        End If

        Return 0
    End Function


    ''' <summary>
    ''' CDbl parses with the current culture, so the decimal separator follows the machine settings;
    ''' failure gives 0.
    ''' </summary>
    Public Function GetDouble(szField As String) As Double
        If (m_arrValues.ContainsKey(szField.ToLower())) Then
            Dim values As cValueStruct = m_arrValues(szField.ToLower())

            Dim dblValue As Double = 0
            Try
                dblValue = CDbl(values.GetValue(m_iRecNo))
            Catch
                dblValue = 0
            End Try

            Return dblValue
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Unlike the other getters, this one strips double quotes and surrounding spaces before
    ''' converting and does not convert empty text.
    ''' </summary>
    Public Function GetDouble(szField As String, szObject As String) As Double

        If (m_arrValues.ContainsKey(szField.ToLower())) Then
            Dim values As cValueStruct = m_arrValues(szField.ToLower())

            Dim dblValue As Double = 0
            Dim szVal As String = values.GetValue(szField, szObject)
            If (szVal IsNot Nothing) Then
                szVal = szVal.Replace(Chr(34), String.Empty)

                szVal = Trim(szVal)


            End If
            If (szVal.Length > 0) Then
                Try
                    dblValue = CDbl(szVal)
                Catch ex As Exception
                    dblValue = 0
                End Try
            End If

            Return dblValue
        End If

        Return 0
    End Function

    ''' <summary>
    ''' CInt rounds fractional text to the nearest integer, halves to even, so "2.5" gives 2; text
    ''' beyond Integer range fails and gives 0.
    ''' </summary>
    Public Function GetInteger(szField As String) As Integer
        If (m_arrValues.ContainsKey(szField.ToLower())) Then
            Dim values As cValueStruct = m_arrValues(szField.ToLower())

            Dim iValue As Integer = 0
            Try
                iValue = CInt(values.GetValue(m_iRecNo))
            Catch ex As Exception
                iValue = 0
            End Try

            Return iValue
        End If

        Return 0
    End Function

    ''' <summary>
    ''' With no values found the maximum stays 0, so EOF is already true right after Decode because
    ''' the cursor starts at 1.
    ''' </summary>
    Public ReadOnly Property EOF As Boolean
        Get
            If (m_iRecNo > m_iMaxRecPos) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Stops one past the maximum, so EOF stays true and further calls change nothing; the usual
    ''' order is Decode, then read and MoveNext until EOF.
    ''' </summary>
    Public Sub MoveNext()
        If (m_iRecNo <= m_iMaxRecPos) Then
            m_iRecNo += 1
        End If

    End Sub

    ''' <summary>
    ''' All occurrences of one key: value texts by occurrence number from pass 2, and
    ''' enclosing-object paths in the same order from pass 1, so position i in both arrays describes
    ''' the same occurrence as long as both passes meet the key in the same order.
    ''' </summary>
    Private Class cValueStruct
        ''' <summary>
        ''' Name in its first-seen spelling; pass 2 builds its search term from it.
        ''' </summary>
        Public m_szFieldName As String

        Private m_arrValues() As String = Nothing
        Private m_arrObjectFields() As String = Nothing
        ''' <summary>
        ''' Number of paths stored so far, which is also the next free index in m_arrObjectFields.
        ''' </summary>
        Private m_iObjects As Integer = 0

        ''' <summary>
        ''' Path text to its cCount, keyed case-sensitively, counting how often each path has been
        ''' seen.
        ''' </summary>
        Private m_objFields As New Hashtable()

        Public ReadOnly Property ObjectCount As Integer
            Get
                Return m_iObjects
            End Get

        End Property

        Private Class cCount
            Public m_iCount As Integer

        End Class


        ''' <summary>
        ''' Grows the array to iRecNo entries and stores at index iRecNo - 1; an occurrence whose
        ''' value could not be cut out leaves its slot Nothing, and a smaller iRecNo would shrink
        ''' the array.
        ''' </summary>
        Public Sub AddValue(iRecNo As Integer, szVal As String)
            If (m_arrValues Is Nothing) Then
                ReDim m_arrValues(iRecNo - 1)

            Else
                ReDim Preserve m_arrValues(iRecNo - 1)
            End If
            m_arrValues(iRecNo - 1) = szVal

        End Sub

        ''' <summary>
        ''' Numbers repeated paths so each stays unique. With "order.items" three times, the first
        ''' is stored plain, the second renames it to "order.items.1" and is stored as
        ''' "order.items.2", and the third finds no plain entry left and is stored as
        ''' "order.items.3". A repeated empty top-level path becomes ".1", ".2".
        ''' </summary>
        Public Sub AddObjectString(szVal As String)
            Dim tCount As cCount

            If (m_objFields.ContainsKey(szVal)) Then
                tCount = m_objFields.Item(szVal)
            Else
                tCount = New cCount()
                m_objFields.Add(szVal, tCount)
            End If
            tCount.m_iCount += 1

            If (m_iObjects > 0) Then
                For iPos As Integer = 0 To m_arrObjectFields.Length - 1
                    ' Only the first occurrence of a path is ever stored without a suffix, so this
                    ' rename happens once, when the second occurrence arrives.
                    If (m_arrObjectFields(iPos).ToLower = szVal.ToLower()) Then
                        m_arrObjectFields(iPos) = m_arrObjectFields(iPos) & "." & CStr(tCount.m_iCount - 1)
                        Exit For
                    End If
                Next
                If (tCount.m_iCount > 1) Then szVal = szVal & "." & CStr(tCount.m_iCount)
            End If


            If (m_iObjects = 0) Then
                ReDim m_arrObjectFields(m_iObjects)

            Else
                ReDim Preserve m_arrObjectFields(m_iObjects)
            End If
            m_arrObjectFields(m_iObjects) = szVal
            m_iObjects += 1

        End Sub

        ''' <summary>
        ''' Record n is index n - 1; a number past the end gives empty text, while 0 or less fails
        ''' on the array access, which GetBoolean catches.
        ''' </summary>
        Default Public ReadOnly Property GetValue(iRecNo As Integer) As String
            Get
                If (m_arrValues IsNot Nothing) Then
                    If (m_arrValues.Length >= iRecNo) Then
                        Return m_arrValues(iRecNo - 1)
                    Else
                        Return String.Empty
                    End If
                Else
                    Return String.Empty
                End If

            End Get
        End Property

        ''' <summary>
        ''' Linear search for the first stored path equal to szObject, ignoring case; its position
        ''' picks the value returned.
        ''' </summary>
        Default Public ReadOnly Property GetValue(szField As String, szObject As String) As String
            Get
                If (m_arrObjectFields IsNot Nothing) Then
                    Dim iPos As Integer = 0
                    Dim iRecPos As Integer = -1
                    For Each szFieldVal As String In m_arrObjectFields
                        If (szFieldVal IsNot Nothing) Then
                            If (szFieldVal.ToLower() = szObject.ToLower) Then
                                iRecPos = iPos
                                Exit For
                            End If
                        End If

                        iPos += 1
                    Next
                    If (iRecPos > -1) Then
                        If (m_arrValues IsNot Nothing) Then
                            If (m_arrValues.Length >= iRecPos + 1) Then
                                Return m_arrValues(iRecPos)
                            End If
                        End If
                    End If
                End If

                Return String.Empty
            End Get
        End Property

        Public Sub New(szFieldName As String)
            m_szFieldName = szFieldName
        End Sub
    End Class


#Region "Record Parsing"
    ''' <summary>
    ''' Lowercase names passed to AddField; the entry at index 0 is the field that opens each
    ''' record.
    ''' </summary>
    Private m_arrFields As New ArrayList()
    ''' <summary>
    ''' Grown by one, keeping earlier records, each time the opening field is met.
    ''' </summary>
    Private m_arrRecords() As cRecordObject
    ''' <summary>
    ''' Index of the record currently being filled.
    ''' </summary>
    Private m_iRecPos As Integer

    ''' <summary>
    ''' One record: lowercase field name to its raw text; a field repeated within the same record
    ''' keeps its last value.
    ''' </summary>
    Public Class cRecordObject

        Private Class cDataObject
            Public m_szField As String
            Public m_szData As String
        End Class

        Private m_arrData As New Hashtable()

        Public Sub AddData(szField As String, szVal As String)
            Dim tDO As cDataObject
            If (Not m_arrData.ContainsKey(szField.ToLower())) Then
                tDO = New cDataObject() With {.m_szField = szField}
                m_arrData.Add(szField.ToLower(), tDO)
            Else
                tDO = CType(m_arrData(szField.ToLower()), cDataObject)
            End If
            tDO.m_szData = szVal

        End Sub

        ''' <summary>
        ''' Default property; a missing field, or text CDbl rejects, gives 0.
        ''' </summary>
        Default Public ReadOnly Property GetDouble(szField As String) As Double
            Get
                Dim tDO As cDataObject = Nothing
                Dim dblRet As Double = 0
                If (m_arrData.ContainsKey(szField.ToLower())) Then
                    tDO = CType(m_arrData(szField.ToLower()), cDataObject)
                End If
                If (Not tDO Is Nothing) Then
                    Try
                        dblRet = CDbl(tDO.m_szData)
                    Catch ex As Exception
                        dblRet = 0
                    End Try
                End If

                Return dblRet
            End Get
        End Property

        ''' <summary>
        ''' Missing field or text CInt rejects gives 0; fractional text is rounded.
        ''' </summary>
        Public ReadOnly Property GetInt(szField As String) As Integer
            Get
                Dim tDO As cDataObject = Nothing
                Dim iRet As Integer = 0
                If (m_arrData.ContainsKey(szField.ToLower())) Then
                    tDO = CType(m_arrData(szField.ToLower()), cDataObject)
                End If
                If (Not tDO Is Nothing) Then
                    Try
                        iRet = CInt(tDO.m_szData)
                    Catch ex As Exception
                        iRet = 0
                    End Try
                End If

                Return iRet
            End Get
        End Property

        ''' <summary>
        ''' A missing field gives an empty string.
        ''' </summary>
        Public ReadOnly Property GetString(szField As String) As String
            Get
                Dim tDO As cDataObject = Nothing
                Dim szReturn As String = String.Empty
                If (m_arrData.ContainsKey(szField.ToLower())) Then
                    tDO = CType(m_arrData(szField.ToLower()), cDataObject)
                End If
                If (Not tDO Is Nothing) Then
                    Try
                        szReturn = tDO.m_szData
                    Catch ex As Exception
                        szReturn = String.Empty
                    End Try
                End If

                Return szReturn
            End Get
        End Property

        Public Sub New()
        End Sub

    End Class

    ''' <summary>
    ''' Must be called before DecodeWithFields; the first field added decides where each record
    ''' begins.
    ''' </summary>
    Public Sub AddField(szField As String)
        m_arrFields.Add(szField.ToLower())
    End Sub

    ''' <summary>
    ''' 0 before DecodeWithFields has created any record.
    ''' </summary>
    Public ReadOnly Property RecordCount As Integer
        Get
            Dim iCount As Integer = 0
            If (Not m_arrRecords Is Nothing) Then
                iCount = m_arrRecords.Length
            End If

            Return iCount
        End Get
    End Property

    ''' <summary>
    ''' Positions are 0-based; any position outside the array gives Nothing instead of throwing.
    ''' </summary>
    Public ReadOnly Property GetRecord(iPos As Integer) As cRecordObject
        Get
            Dim tRec As cRecordObject = Nothing
            If (Not m_arrRecords Is Nothing) Then
                Try
                    tRec = m_arrRecords(iPos)
                Catch ex As Exception
                    ' Nothing there
                End Try
            End If

            Return tRec
        End Get
    End Property

    ''' <summary>
    ''' Runs only with at least one registered field and non-empty text. It collects characters
    ''' until the buffer ends with a quote and a colon, takes the key name after the last quote
    ''' before that, and for registered keys cuts the value out right after the colon. Values met
    ''' before the first record exists are dropped.
    ''' </summary>
    Public Sub DecodeWithFields()
        If (m_arrFields.Count > 0) Then
            If (Not m_szJSONString Is Nothing AndAlso m_szJSONString.Length > 0) Then

                Dim szBuffer As String = String.Empty
                Dim szCurrentField As String = String.Empty

                Dim iFieldStart As Integer = -1
                Dim szF As Char
                ' 1-based positions 1 to Length - 1, so the final character is never read.
                For iPos As Integer = 1 To m_szJSONString.Length - 1
                    szF = Mid(m_szJSONString, iPos, 1)
                    szBuffer &= szF

                    If (szBuffer.EndsWith(Chr(34) & ":")) Then
                        ' Now we need to go back to ',"
                        iFieldStart = 0
                        ' Drops the closing quote and colon: buffer `,"age":` becomes `,"age`,
                        ' whose last quote is at index 1, so iFieldStart becomes 2, then 3, and
                        ' Mid from 3 gives "age".
                        Dim szFieldString As String = Mid(szBuffer, 1, szBuffer.Length - 2)
                        For iF2 As Integer = szFieldString.Length - 1 To 0 Step -1
                            If (CStr(szFieldString(iF2)) = Chr(34)) Then
                                iFieldStart = iF2 + 1
                                Exit For
                            End If
                        Next

                        If (iFieldStart > 0) Then
                            iFieldStart += 1
                            ' A length of iPos always reaches the end of the string, so this is
                            ' everything after the quote.
                            szCurrentField = Mid(szFieldString, iFieldStart, iPos)
                            If (m_arrFields.Contains(szCurrentField.ToLower())) Then
                                ' The opening field appends a fresh empty record and makes it
                                ' current before its own value is stored.
                                If (m_arrFields(0) = szCurrentField.ToLower()) Then
                                    If (m_arrRecords Is Nothing) Then
                                        m_iRecPos = 0
                                    Else
                                        m_iRecPos = m_arrRecords.Length
                                    End If
                                    ReDim Preserve m_arrRecords(m_iRecPos)
                                    m_arrRecords(m_iRecPos) = New cRecordObject()
                                End If

                                If (Not m_arrRecords Is Nothing) Then

                                    ' Moves to the first character after the colon.
                                    iPos += 1

                                    Dim iStart As Integer = iPos
                                    Dim iEnd As Integer = -1

                                    Dim iSearch As Integer = 0
                                    ' The value ends at the next comma, quote or closing brace,
                                    ' but a delimiter as the very first character, the opening
                                    ' quote of a string, only moves iStart past it. So "Bob" gives
                                    ' Bob, 42, gives 42, "" gives empty, and a space after the
                                    ' colon stays in the value.
                                    While iPos < m_szJSONString.Length
                                        szF = Mid(m_szJSONString, iPos, 1)

                                        If (CStr(szF) = ",") Then
                                            ' Should end here...
                                            iEnd = iPos
                                        End If

                                        If (CStr(szF) = Chr(34)) Then
                                            iEnd = iPos
                                        End If

                                        If (CStr(szF) = "}") Then
                                            iEnd = iPos
                                        End If

                                        If (iEnd <> -1) Then
                                            If (iSearch > 0) Then
                                                Exit While
                                            Else
                                                ' Restart;
                                                iStart = iPos + 1
                                                iEnd = -1
                                            End If
                                        End If
                                        iSearch += 1
                                        iPos += 1
                                    End While


                                    ' For 42 at positions 10 and 11 with the comma at 12, iL is 2.
                                    Dim iL As Integer = iEnd - iStart
                                    Dim szFieldValue As String
                                    If (iL > 0) Then
                                        szFieldValue = Mid(m_szJSONString, iStart, iL)
                                    Else
                                        szFieldValue = String.Empty
                                    End If
                                    m_arrRecords(m_iRecPos).AddData(szCurrentField, szFieldValue)
                                End If
                            End If

                        End If

                        ' The buffer restarts after every key, registered or not, so the backward
                        ' quote search only sees text since the previous key.
                        szBuffer = String.Empty
                    End If
                Next
            End If


        End If

    End Sub


#End Region

    ''' <summary>
    ''' Rebuilds m_arrValues and resets the cursor to record 1; returns True when at least one key
    ''' with a non-object value was found.
    ''' </summary>
    Public Function Decode() As Boolean
        m_arrValues.Clear()

        Dim szPreviousC As Char
        ' Lets "}" followed by whitespace and then "]" still count as the end of an array of
        ' objects.
        Dim szPrevNonSpace As Char
        ' Index of the current character in pass 1, counted by hand because For Each gives no
        ' position.
        Dim iFieldLength As Integer = 0
        Dim iFieldStart As Integer
        Dim iFieldEnd As Integer
        Dim szFieldDescription As String
        Dim iLen As Integer
        ' Dot-joined names of the enclosing objects, e.g. "order.items"; extended when a key opens
        ' an object and shortened at "]" after "}" or when a key follows a closed object.
        Dim szParentField As String = String.Empty

        ' We will start at rec No 1 here already.
        m_iMaxRecPos = 0
        m_iRecNo = 1

        ' Firstly pass just to find al the fields specified.
        For Each szC As Char In m_szJSONString
            ' A "]" after "}" closes an array of objects, so the last segment is cut from the dotted
            ' parent path. "order.items" becomes "order", and a path without a dot becomes empty.
            If (CStr(szC) = "]" AndAlso szPrevNonSpace = "}"c) Then
                ' This has jumped back to the start of the parent field..
                ' So find the previous "."
                Dim iDotPos As Integer = -1
                For iP As Integer = szParentField.Length - 2 To 0 Step -1
                    If (CStr(szParentField(iP)) = ".") Then
                        iDotPos = iP
                        Exit For
                    End If
                Next
                If (iDotPos > -1) Then
                    szParentField = Mid(szParentField, 1, iDotPos)
                Else
                    szParentField = String.Empty
                End If

            End If

            If (CStr(szC) = ":") Then
                ' Only a colon directly after a quote marks a key; a space between them is not
                ' recognised.
                If (szPreviousC = Chr(34)) Then

                    iFieldStart = iFieldLength + 1

                    ' Does the value open an object, or an array of objects?
                    Dim bIsObject As Boolean = False
                    ' Looks ahead past spaces: "{", or "[" directly followed by "{", means the key
                    ' opens an object; any other character, including "[" then a scalar or "[ {",
                    ' means a plain value.
                    For iPos As Integer = iFieldStart To m_szJSONString.Length - 1
                        If (CStr(m_szJSONString(iPos)) = "{" Or CStr(m_szJSONString(iPos)) = "[") Then
                            If (CStr(m_szJSONString(iPos)) = "[" AndAlso CStr(m_szJSONString(iPos + 1)) <> "{") Then
                                Exit For
                            End If
                            bIsObject = True
                            Exit For
                        End If
                        If (CStr(m_szJSONString(iPos)) <> " ") Then
                            Exit For
                        End If
                    Next

                    ' Preceding comma must be here somewhere, so now go back to it.
                    iFieldEnd = -1
                    ' iFieldLength is the colon's index, so the scan starts at the last character
                    ' of the key, past its closing quote.
                    iFieldStart = iFieldLength - 2
                    Dim bFoundQuote As Boolean = False
                    If (iFieldStart > 0) Then
                        For iPos As Integer = iFieldStart To 0 Step -1
                            ' With a parent path the scan goes on past the opening quote over
                            ' commas and spaces; reaching "}" means a sibling object just closed,
                            ' so one level is dropped, as in "a":{"b":1},"c":2 where c ends up at
                            ' the top level.
                            If (Not bFoundQuote) Then
                                If (m_szJSONString(iPos) = Chr(34)) Then
                                    iFieldEnd = iPos
                                    If (szParentField.Length = 0) Then
                                        Exit For
                                    End If
                                    bFoundQuote = True
                                End If
                            Else
                                If (CStr(m_szJSONString(iPos)) = "}") Then
                                    ' The previous object has closed, so step back out of it.
                                    Dim iDotPos As Integer = -1
                                    For iP As Integer = szParentField.Length - 2 To 0 Step -1
                                        If (CStr(szParentField(iP)) = ".") Then
                                            iDotPos = iP
                                            Exit For
                                        End If
                                    Next
                                    If (iDotPos > -1) Then
                                        szParentField = Mid(szParentField, 1, iDotPos)
                                    Else
                                        szParentField = String.Empty
                                    End If
                                    Exit For
                                End If
                                If (CStr(m_szJSONString(iPos)) <> "," AndAlso CStr(m_szJSONString(iPos)) <> " ") Then
                                    Exit For
                                End If
                            End If
                        Next
                    End If

                    If (iFieldEnd > -1) Then
                        ' Enclosed with quotes, get field name only.
                        iLen = iFieldLength - (iFieldEnd + 2)
                        szFieldDescription = Mid(m_szJSONString, iFieldEnd + 2, iLen)

                        ' Object keys only extend the path and get no value entry.
                        If (bIsObject) Then
                            If (szParentField.Length > 0) Then
                                szParentField &= "."
                            End If
                            szParentField &= szFieldDescription
                        Else
                            Dim objValue As cValueStruct
                            ' Keys that differ only in case share one entry, keeping the first
                            ' spelling.
                            If (Not m_arrValues.ContainsKey(szFieldDescription.ToLower)) Then
                                objValue = New cValueStruct(szFieldDescription)
                                m_arrValues.Add(szFieldDescription.ToLower(), objValue)
                            Else
                                objValue = m_arrValues(szFieldDescription.ToLower())
                            End If

                            ' Occurrence paths are added in document order, matching the numbering
                            ' pass 2 gives the values.
                            objValue.AddObjectString(szParentField)
                        End If
                    End If
                End If
            End If
            szPreviousC = szC
            If (Not Char.IsWhiteSpace(szC)) Then szPrevNonSpace = szC
            iFieldLength += 1

        Next


        ' Now we have a full list of things for each Record.
        Dim iSearchPos As Integer = 0
        Dim iFieldID As Integer = 1

        For Each oField As DictionaryEntry In m_arrValues

            Dim oValue As cValueStruct = CType(oField.Value, cValueStruct)
            Dim szSearchTerm As String = Chr(34) & oValue.m_szFieldName & Chr(34) & ":"
            Dim iStartValPos As Integer
            Dim szData As String

            iSearchPos = 0
            ' Numbering restarts for every key, so the nth match of each key lands in record n.
            iFieldID = 0

            ' Pass 2:
            ' We now want to gather all the data for each object.
            ' So we need to read in each bit of data.
            Do While True
                ' Case-insensitive search for the quoted key and colon anywhere in the text,
                ' resuming one past the previous match; a space before the colon is not matched,
                ' just as in pass 1.
                iFieldStart = m_szJSONString.IndexOf(szSearchTerm, iSearchPos, StringComparison.CurrentCultureIgnoreCase)

                If (iFieldStart > -1) Then
                    ' Save that position for the next search.
                    iSearchPos = iFieldStart + 1
                    iFieldID += 1

                    iStartValPos = iFieldStart + szSearchTerm.Length
                    ' Spaces after the colon are skipped.
                    Do While iStartValPos < m_szJSONString.Length - 1 AndAlso Char.IsWhiteSpace(m_szJSONString(iStartValPos))
                        iStartValPos += 1
                    Loop
                    Dim cFirstC As Char = CChar(m_szJSONString(iStartValPos))
                    ' An opening quote or bracket is skipped. iLen counts characters from
                    ' iStartValPos and the final Mid takes one fewer, so a quoted value starts at
                    ' 0 to cancel its closing quote while the others start at 1.
                    Select Case CChar(m_szJSONString(iStartValPos))
                        Case Chr(34)
                            iStartValPos += 1
                            iLen = 0
                        Case "["c
                            iStartValPos += 1
                            iLen = 1
                        Case Else
                            iLen = 1
                    End Select

                    iFieldEnd = -1
                    Dim bDecode As Boolean
                    ' A comma or brace ends the value only once bDecode is set: at once for bare
                    ' values, after the closing quote for strings; a value opened with "[" ends at
                    ' "]".
                    Select Case cFirstC
                        Case Chr(34)
                            bDecode = False
                        Case "["c
                            bDecode = False
                        Case Else
                            bDecode = True
                    End Select
                    For iPos As Integer = iStartValPos To m_szJSONString.Length

                        ' Any quote, including the closing one of a string, lets the next comma or
                        ' brace end the value.
                        If (m_szJSONString(iPos) = Chr(34)) Then bDecode = True

                        If (CStr(m_szJSONString(iPos)) = ",") Then
                            If (bDecode) Then
                                iFieldEnd = iPos
                                Exit For
                            End If
                        End If
                        If (CStr(m_szJSONString(iPos)) = "}") Then
                            If (bDecode) Then
                                iFieldEnd = iPos
                                Exit For
                            End If
                        End If

                        If (CStr(m_szJSONString(iPos)) = "]") Then
                            If (CStr(cFirstC) = "[") Then
                                iFieldEnd = iPos
                                Exit For
                            End If
                        End If
                        iLen += 1

                    Next

                    If (iFieldEnd > -1) Then
                        If (iLen > 0) Then
                            ' For "a": 12, the value starts at '1' with iLen 1 and reaches 3 at
                            ' the comma; Mid from 1-based iStartValPos + 1, which is that '1',
                            ' takes 2 characters, "12".
                            szData = Mid(m_szJSONString, iStartValPos + 1, iLen - 1)
                            oValue.AddValue(iFieldID, szData)
                            ' The largest occurrence number of any key sets how many records the
                            ' cursor can visit.
                            If (iFieldID > m_iMaxRecPos) Then m_iMaxRecPos = iFieldID
                        End If
                    End If

                Else
                    ' No further data
                    Exit Do
                End If
            Loop
            ' Do loop ends
        Next

        ' Success depends only on pass 1 having registered a key, not on any value being cut out.
        If (m_arrValues.Count > 0) Then
            Return True
        Else
            Return False
        End If
    End Function

End Class
