''' <summary>
''' Maps the Barcodes table, which links barcode strings to PLU numbers, onto cRecordset and keeps
''' one process-wide Hashtable cache of cBarcodeRec objects keyed by barcode text. The constructor
''' fills the shared field, program and index descriptions once. RenvaDexGetDataPreFetch empties the
''' table and the cache, and DecodeRenvaDexLine then writes incoming lines one row at a time.
''' FindCache and FindBarCodes load the whole table into the cache on first use, and DeleteBarCode,
''' UpdateCache and ClearCache keep the cache in step with the table. PriceFromBarCode is a
''' standalone helper that reads a price or weight embedded in a barcode's digits.
''' </summary>
Public Class cBarcodes
    Inherits cRecordset

    ''' <summary>
    ''' Shared by all instances and filled only by the first constructor call, so every cBarcodes
    ''' reports the same field, program and index descriptions.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' Maps barcode text to cBarcodeRec and is shared across instances. It stays Nothing until
    ''' Cache or UpdateCache creates it, and FindCache and FindBarCodes treat Nothing as the signal
    ''' to load the whole table.
    ''' </summary>
    Private Shared m_Cache As Hashtable = Nothing
    Public Overrides ReadOnly Property IndexInfo() As EposDatabase.cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property
    Public Overrides ReadOnly Property ProgramInfo() As EposDatabase.cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property
    Public Overrides ReadOnly Property FieldInfo() As EposDatabase.cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property

    ''' <summary>
    ''' Empties the whole table before an import. The cache is cleared only when the delete
    ''' succeeds, and the return value reports that delete's outcome.
    ''' </summary>
    Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cRecordset.cProgInfo) As Boolean
        If Execute("Delete From " & TableName, True) Then
            ClearCache()
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Writes one incoming line as a row. Fields are separated by Chr(3) and matched to arrFields
    ''' by position, and a line whose field count differs from arrFields is ignored without error.
    ''' </summary>
    Public Overrides Sub DecodeRenvaDexLine(ByVal arrFields As System.Collections.ArrayList, ByVal objProgram As EposDatabase.cRecordset.cProgInfo, ByVal szLine As String)
        If Not szLine Is Nothing AndAlso szLine.Length > 0 Then
            Dim arrLines As String() = szLine.Split(Chr(3))
            Dim objField As EposDatabase.cFieldInfo
            Dim szKey As String = String.Empty
            If arrLines.Length = arrFields.Count Then
                ' The query asks for ID -1. When it returns no row a new record is added, when it
                ' returns exactly one row that row is edited, and when it returns more rows
                ' nothing is written.
                If Open("Select * From " & Me.TableName & " WHERE ID = -1", False) AndAlso Me.RecordCount <= 1 Then
                    If EOF Then
                        AddNew()
                    Else
                        Edit()
                    End If
                    For iField As Integer = 0 To arrFields.Count - 1
                        objField = arrFields.Item(iField)
                        If Not objField Is Nothing Then
                            Dim szLineVal As String = arrLines.GetValue(iField)
                            Select Case objField.Type
                                Case EposDatabase.cFieldInfo.enumdbFieldType.DateTime
                                    Dim syDateTime() As String = szLineVal.Split(" "c)
                                    ' A date-time value must be a date and a time separated by a
                                    ' single space. Otherwise the field is skipped and keeps
                                    ' whatever value the record already had.
                                    If syDateTime.Length <> 2 Then Continue For
                                    Dim szDate As String = syDateTime(0)
                                    Dim szTime As String = syDateTime(1)
                                    ' The date is read by position as day/month/year and the time
                                    ' as hours:minutes:seconds before MakeDate assembles them.
                                    Dim arrDate As String() = szDate.Split("/"c)
                                    Dim arrTime As String() = szTime.Split(":"c)
                                    Dim iHours As Integer
                                    Dim iMins As Integer
                                    Dim iSecs As Integer
                                    Dim iDays As Integer
                                    Dim iMonths As Integer
                                    Dim iYears As Integer
                                    ' Parts that are missing stay 0 and are passed to MakeDate as 0.
                                    ' A part that fails CInt skips the field and leaves it unset.
                                    If arrDate.Length = 3 Then
                                        Try
                                            iDays = CInt(arrDate(0))
                                        Catch ex As Exception
                                            Continue For
                                        End Try

                                        Try
                                            iMonths = CInt(arrDate(1))
                                        Catch ex As Exception
                                            Continue For
                                        End Try


                                        Try
                                            iYears = CInt(arrDate(2))
                                        Catch ex As Exception
                                            Continue For
                                        End Try
                                    End If
                                    If arrTime.Length = 3 Then
                                        Try
                                            iHours = CInt(arrTime(0))
                                        Catch ex As Exception
                                            Continue For
                                        End Try

                                        Try
                                            iMins = CInt(arrTime(1))
                                        Catch ex As Exception
                                            Continue For
                                        End Try

                                        Try
                                            iSecs = CInt(arrTime(2))
                                        Catch ex As Exception
                                            Continue For
                                        End Try

                                    End If
                                    Dim dtField As Date = EposDatabase.cUtilities.MakeDate(iDays, iMonths, iYears, iHours, iMins, iSecs)
                                    Fields(objField.FieldName) = dtField
                                Case EposDatabase.cFieldInfo.enumdbFieldType.BitField
                                    ' Only the exact text "1" stores True; "0", an empty string,
                                    ' "true" or anything else stores False.
                                    If arrLines(iField) = "1" Then
                                        Fields(objField.FieldName) = True
                                    Else
                                        Fields(objField.FieldName) = False
                                    End If
                                Case Else
                                    ' Every other field type is stored as the raw text, and
                                    ' converting it is left to the recordset.
                                    Fields(objField.FieldName) = szLineVal
                            End Select
                        End If
                    Next
                    ' Update commits the row once all fields are set. The Close below runs whether
                    ' or not Open succeeded.
                    Update()
                End If
                Close()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Removes duplicate and empty barcodes. Rows are read in ID order, the first row holding each
    ''' barcode is kept, and every later row with that barcode is marked for deletion. The first
    ''' empty-barcode row is also marked, so all empty-barcode rows go, while rows whose barcode
    ''' reads as Nothing are left alone. For example, IDs 1 "A", 2 "A" and 3 "" mark IDs 2 and 3.
    ''' </summary>
    Public Overrides Sub CleanUpRecords(ByVal szAppPath As String)
        Dim arrRemove As New ArrayList
        Dim szBarCode As String
        Dim lID As Long
        Dim hsBarCodes As New System.Collections.Hashtable()
        If Open("Select * from Barcodes order by ID", True) Then
            Do While Not EOF
                szBarCode = StringValue("BarCode")
                lID = LongValue("ID")
                If Not szBarCode Is Nothing Then
                    If hsBarCodes.ContainsKey(szBarCode) Then
                        arrRemove.Add(lID)
                    Else
                        hsBarCodes.Add(szBarCode, Nothing)
                        If szBarCode.Length = 0 Then
                            arrRemove.Add(lID)
                        End If
                    End If
                End If
                MoveNext()
            Loop
        End If
        Close()
        ' Rows are deleted by ID only after the scan's recordset is closed. The cache is not
        ' touched here.
        If arrRemove.Count > 0 Then
            For Each lID In arrRemove
                DeleteALL("ID=" & lID)
            Next
            arrRemove.Clear()
        End If
    End Sub

    Public Sub DeleteBarCode(ByVal objRec As cBarcodeRec)
        ' The Where clause matches PluNo and the barcode, so only objRec's barcode row is deleted,
        ' from the table and from the cache.
        If Execute("Delete From " & TableName & " Where PluNo=" & objRec.m_lPluNo & " And Barcode='" & Replace(objRec.m_szBarCode, "'", "''") & "'", True) Then
            RemoveCacheRecWithOffset(objRec.m_lPluNo, objRec.m_szBarCode)
        End If
    End Sub


    ''' <summary>
    ''' Shared descriptions are built only while they are still Nothing, so later instances just set
    ''' their own table names and reuse them.
    ''' </summary>
    Public Sub New()
        TableName = "Barcodes"
        '''''''''''''''''''''''''''''
        ' Setup the program info
        '''''''''''''''''''''''''''''
        Const RenvaDexTableName2 As String = "PLUBarcodes"
        RenvaDexTableName = RenvaDexTableName2
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection()
            AddProg(cProgramItems.enumProgramOptions.ePlus, "Plu Barcodes", "frmPlus", 0, True, False, True, True, True, True, True, False, String.Empty, True, String.Empty)
        End If

        '''''''''''''''''''''''''''''
        ' Setup the field info
        '''''''''''''''''''''''''''''
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection()
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("PluNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, True, "PLU")
            AddField("Barcode", cFieldInfo.enumdbFieldType.nVarCharField, 0, 45, False, "Barcode")
        End If

        '''''''''''''''''''''''''''''
        ' Setup date structure
        '''''''''''''''''''''''''''''
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection()
            Dim arrIndexes() As String = {"PluNo"}
            AddIndex(1, arrIndexes, False)
        End If

    End Sub

    'initialise the list
    Public Function InitListView(ByVal lPluNo As Long, ByVal objView As CustomControl.ListBoxEx) As Boolean
        ' Fills objView with one column listing every non-empty barcode of lPluNo. The result is
        ' always True, even when the query fails and the list is left empty.
        CType(objView, System.Windows.Forms.ListBox).Items.Clear()
        objView.AddCol(1, 1, 200, System.Drawing.StringAlignment.Near)
        If Open("Select * From Barcodes Where PluNo = " & lPluNo, True) Then
            Do While Not EOF
                If StringValue("BarCode").Length > 0 Then
                    Dim objItem As New CustomControl.ListBoxEx.ListBoxExItem
                    objItem(1, 1) = StringValue("BarCode")
                    CType(objView, System.Windows.Forms.ListBox).Items.Add(objItem)
                End If
                MoveNext()
            Loop
        End If
        Close()
        Return True
    End Function

#Region "Cacheing"

    ''' <summary>
    ''' Removes a cache entry by barcode alone. Null, empty or uncached keys do nothing.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If Not szKey Is Nothing AndAlso szKey.Length > 0 Then
            If Not m_Cache Is Nothing AndAlso m_Cache.Contains(szKey) Then
                m_Cache.Remove(szKey)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Works like RemoveCacheRec, but removes the entry only if its record belongs to lPluNo,
    ''' because the cache holds a single record per barcode and that record may belong to another
    ''' PLU.
    ''' </summary>
    Public Sub RemoveCacheRecWithOffset(ByVal lPluNo As Long, ByVal szKey As String)
        If Not szKey Is Nothing AndAlso szKey.Length > 0 Then
            If Not m_Cache Is Nothing AndAlso m_Cache.Contains(szKey) Then
                Dim objRec As EposDatabase.cBarcodeRec = m_Cache.Item(szKey)
                If objRec.m_lPluNo = lPluNo Then
                    m_Cache.Remove(szKey)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The barcode text is the cache key, the same key UpdateCache stores under.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            '''''''''''''''''''''''
            ' BarCode
            '''''''''''''''''''''''
            Return StringValue("BarCode")
        End Get
    End Property

    Public Sub ClearCache()
        If Not m_Cache Is Nothing Then
            m_Cache.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Adds or refreshes the cache entry for the current row, and rows with an empty or null
    ''' barcode are never cached. An existing entry is re-initialised in place rather than replaced,
    ''' so references callers already hold still point at the cached object.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim szCacheKey As String = Me.StringValue("BarCode")
        Dim objCacheRec As EposDatabase.cBarcodeRec
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable()
        End If
        If Not szCacheKey Is Nothing AndAlso szCacheKey.Length > 0 AndAlso Not m_Cache Is Nothing Then
            If m_Cache.ContainsKey(szCacheKey) Then
                objCacheRec = m_Cache.Item(szCacheKey)
                objCacheRec.InitFromDatabase(Me)
            Else
                objCacheRec = New EposDatabase.cBarcodeRec()
                objCacheRec.InitFromDatabase(Me)
                m_Cache.Add(szCacheKey, objCacheRec)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the cache from the whole table in PluNo order. When several rows share a barcode
    ''' they all feed the same entry, each refreshing it in turn. An empty table or a failed query
    ''' still leaves an empty, non-Nothing cache, so lookups do not reload on every call.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable()
        Else
            m_Cache.Clear()
        End If
        If Me.Open("Select * from " & TableName & " Order By PluNo", True) = True Then
            Do While EOF = False
                UpdateCache()
                MoveNext()
            Loop
        End If
        Me.Close()
    End Sub

#End Region

#Region "Shared Functions"
    ''' <summary>
    ''' Result of PriceFromBarCode; m_dPrice stays 0 when no price could be read.
    ''' </summary>
    Public Class cPriceFromBarCodeResult
        Public m_dPrice As Decimal
        Public m_dWeight As Double
    End Class
    ''' <summary>
    ''' Scans a barcode for an embedded price and returns it
    ''' </summary>
    Public Shared Function PriceFromBarCode(ByVal szAppPath As String, ByVal iPricePos As Integer, ByVal szBarcode As String, ByVal lPluNo As Long, ByVal eBarCodeType As EposDatabase.cOptionsRec.eEmbeddedBarCodeType) As cPriceFromBarCodeResult
        ' Reads from iPricePos (1-based) to the end of the barcode, after dropping a trailing
        ' check digit when the code passes IsValidGtin. The digits are left-padded to at least
        ' four, and a point goes before the last two (price) or three (weight) digits. For
        ' example, remaining digits "0199" give 1.99 as a price and 0.199 as a weight, and "5"
        ' becomes "0005", which gives 0.05 as a price. A position of 0 or beyond the barcode
        ' length returns a 0 price without logging.
        Dim objResult As New cPriceFromBarCodeResult()
        Dim szPrice As String = String.Empty
        Dim iLenDecriment As Integer = 2
        Dim iMaxPriceDigits As Integer = 4
        If iPricePos > 0 AndAlso szBarcode.Length >= iPricePos Then
            'Adjust offset
            Select Case eBarCodeType
                Case EposDatabase.cOptionsRec.eEmbeddedBarCodeType.ePrice
                    iLenDecriment = 2
                Case EposDatabase.cOptionsRec.eEmbeddedBarCodeType.eWeight
                    iLenDecriment = 3
                Case Else '' LEGACY support
                    iLenDecriment = 2
            End Select
            ' The check digit is stripped after the length test, so an iPricePos equal to the full
            ' length of a valid GTIN leaves no digits, pads to "0000" and reads as 0.
            If cUtilities.IsValidGtin(szBarcode) Then
                szBarcode = Mid(szBarcode, 1, szBarcode.Length - 1)
            End If
            Try
                szPrice = Mid(szBarcode, iPricePos)
            Catch ex As Exception

            End Try

            'Pad price
            szPrice = szPrice.PadLeft(iMaxPriceDigits, CChar("0"))
            'then decriment the length
            szPrice = szPrice.Insert(szPrice.Length - iLenDecriment, ".")
            ' Text that does not parse as a number is logged with the barcode and type, and gives
            ' a price of 0 rather than an error.
            Try
                objResult.m_dPrice = CDec(CDbl(szPrice))
            Catch ex As Exception
                EposDatabase.cLog.Log(szAppPath, EposDatabase.cLog.eLogType.eBarCodes, "Price From Barcode Failed: " & szPrice & " Barcode: " & szBarcode & " Type: " & CInt(eBarCodeType))
                objResult.m_dPrice = 0
            End Try

        End If
        Return objResult
    End Function

    ''' <summary>
    ''' Prefix search over the cache, which is loaded first if needed. Returns every cached record
    ''' whose barcode starts with szBarCode, in Hashtable order, which is undefined. Returns Nothing
    ''' rather than an empty list when nothing matches or szBarCode is empty, and an exception
    ''' during the scan ends it and returns whatever was collected so far.
    ''' </summary>
    Public Function FindBarCodes(ByVal szBarCode As String) As ArrayList
        If m_Cache Is Nothing Then
            Cache()
        End If
        Dim arr As ArrayList = Nothing
        If Not szBarCode Is Nothing AndAlso szBarCode.Length > 0 AndAlso Not m_Cache Is Nothing Then
            Try
                Dim objEnum As IDictionaryEnumerator = m_Cache.GetEnumerator()
                Dim obString As DictionaryEntry
                Dim objBarCode As cBarcodeRec
                Do While objEnum.MoveNext = True
                    obString = objEnum.Current
                    objBarCode = obString.Value
                    If Not objBarCode Is Nothing AndAlso objBarCode.m_szBarCode.StartsWith(szBarCode) Then
                        If arr Is Nothing Then
                            arr = New ArrayList()
                        End If
                        arr.Add(objBarCode)
                    End If
                Loop
            Catch ex As Exception

            End Try
        End If
        Return arr
    End Function


    ''' <summary>
    ''' Exact barcode lookup in the cache, which loads the table on first use; returns Nothing when
    ''' the barcode is absent. szBarCode must not be Nothing, because Hashtable.ContainsKey throws
    ''' on a null key.
    ''' </summary>
    Public Function FindCache(ByVal szBarCode As String) As cBarcodeRec
        If m_Cache Is Nothing Then
            Cache()
        End If
        Dim objRec As cBarcodeRec
        If m_Cache.ContainsKey(szBarCode) Then
            objRec = m_Cache.Item(szBarCode)
        Else
            objRec = Nothing
        End If

        Return objRec
    End Function

#End Region

End Class
