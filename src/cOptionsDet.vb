''' <summary>
''' Stores single-string settings in the OptionsDet table: one row per eRecordType value, with the
''' text in StringValue. UpdateDetRec is the write path; it inserts or edits the row for a type and
''' makes at most two attempts. The readers open the row for a type and return its text, or convert
''' it to Boolean, Long or Integer. When the row is missing, empty or unconvertible they return an
''' empty string, False or 0. CleanUpRecords keeps the lowest-ID row for each type and deletes the
''' rest. The schema collections are shared and built by the first constructor.
''' </summary>
Public Class cOptionsDet
    Inherits cRecordset
    ''' <summary>
    ''' Shared by every instance and filled once by the first constructor; the overridden properties
    ''' at the end of the class return them.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' The numbers are stored in RecordType, so an existing member's value must not change. The
    ''' values skip numbers; for example, 6, 20 and 28 to 30 have no member.
    ''' </summary>
    Public Enum eRecordType
        eUNKNOWN = 0
        eLoyaltyWebServiceURL = 1
        eRoomsWebServiceURL = 2
        eScreenSaverText = 3
        eSalesPostingURL = 4
        eFileImportURL = 5
        eTerminalLockedRearMessage1 = 7
        eTerminalLockedRearMessage2 = 8
        eAdjustmentSavingText = 9
        eTotalizerText1 = 10
        eTotalizerText2 = 11
        eTotalizerText3 = 12
        eTotalizerText4 = 13
        eTotalizerText5 = 14
        eGiftCardDescription = 15
        ePelviVioDataBaseUser = 16
        ePelviVioDataBasePass = 17
        eWebServiceUserName = 18
        eWebServicePassword = 19
        ePelviVioDataBaseOwner = 21
        eMailServer = 22
        eMailUserName = 23
        eMailPassword = 24
        eMailFromAddress = 25
        eCustomMasterError1 = 26
        eCustomMasterError2 = 27
        eGiftCardStubFooter1 = 31
        eGiftCardStubFooter2 = 32
        eGiftCardStubFooter3 = 33
        eTransIDText = 34       '  for here/take away/delivery linked to tran types (text added to details.  can use ~ for renvaDex source)
        eBillFooterText = 35
        eResInterfaceIP = 36
        eResInterfacePort = 37
        eResLocation = 38
        eProxyAddress = 44
        eProxyUserName = 45
        eProxyPassword = 46
        eProxyDomain = 47
        eProxyPort = 48
        eTALocationCode = 49
        eFooter2Line01Text = 50
        eFooter2Line02Text = 51
        eFooter2Line03Text = 52
        eFooter2Line04Text = 53
        eFooter2Line05Text = 54
        eFooter2Line06Text = 55
        eFooter2Line07Text = 56
        eFooter2Line08Text = 57
        eFooter2Line09Text = 58
        eFooter2Line10Text = 59

        eRoomNoMask = 60
        eWebVouchersURL = 61
        eEposDataImportTimeout = 62
        eFileImportServiceTimeout = 63
        eLoyaltyWebServiceTimeout = 64
        eWebVouchersServiceTimeout = 65
        eRoomsWebServiceTimeout = 67
        '--- playlink  -------
        ePlayLinkStartHour = 68
        ePlayLinkStartMin = 69
        ePlayLinkSlotDuration = 70
        ePlayLinkEndHour = 71
        ePlayLinkEndMin = 72
        ePlayLinkBandColors01 = 73
        ePlayLinkBandColors02 = 74
        ePlayLinkBandColors03 = 75
        ePlayLinkBandColors04 = 76
        ePlayLinkBandColors05 = 77
        ePlayLinkBandColors06 = 78
        ePlayLinkBandColors07 = 79
        ePlayLinkBandColors08 = 80
        ePlayLinkBandColors09 = 81
        ePlayLinkBandColors10 = 82
        ePlayLinkMaxCapacity = 83
        ePlayLinkBandinUse01 = 84
        ePlayLinkBandinUse02 = 85
        ePlayLinkBandinUse03 = 86
        ePlayLinkBandinUse04 = 87
        ePlayLinkBandinUse05 = 88
        ePlayLinkBandinUse06 = 89
        ePlayLinkBandinUse07 = 90
        ePlayLinkBandinUse08 = 91
        ePlayLinkBandinUse09 = 92
        ePlayLinkBandinUse10 = 93
        ePlayLinkDefaultArea = 94
        ePayPalWebServiceURL_OLD = 95
        ePayPalWebServiceTimeout_OLD = 96
        eResKey = 97
        eResSecret = 98
        eResSecondSecret = 99
        eGivExHost1 = 100
        eGivExHost2 = 101
        eGivExPort1 = 102
        eGivExPort2 = 103
        eGivExUserID = 104
        eGivExPassword = 105
        eGivExReadTimeOut = 106
        eGivexGiftCardDescription = 107
        eGivExFooter1 = 108
        eGivExFooter2 = 109
        eGivExFooter3 = 110
        eGivExFooter4 = 111
        eGivExFooter5 = 112
        eGivexLoyaltyDescription = 113  ' for future use
        ePostCode = 114
        eNOTUSED_HTTPServerPort = 122
        eNOTUSED_PowerSaveFromHour = 123
        eNOTUSED_PowerSaveToHour = 124
        eNOIPUserName = 125
        eNOIPPassword = 126
        eNOIPDomain = 127
        eNOIPSystem = 128
        eTipsRoomsPostingCode = 129
        eWebOrdersAPIWebServiceTimeout = 130
        eWebOrdersServiceURL = 131
        eMinCookingTimeMins = 133
        eWebOrdersPollType = 134
        eKioskStartKeyboard = 135
        eWebOrderFlags1 = 136
        eJournalDisplay = 137
        eLiveStoreURL = 138
        eLiveStoreTimeOut = 139
        eRefundReceiptFooter01 = 143
        eRefundReceiptFooter02 = 144
        eRefundReceiptFooter03 = 145
        eRefundReceiptFooter04 = 146
        eRefundReceiptFooter05 = 147
        eRefundReceiptFooter06 = 148
        eRefundReceiptFooter07 = 149
        eRefundReceiptFooter08 = 150
        eRefundReceiptFooter09 = 151
        eRefundReceiptFooter10 = 152
        eRefundReceiptFooter11 = 153
        eRefundReceiptFooter12 = 154
        eRefundReceiptFooter13 = 155
        eRefundReceiptFooter14 = 156
        eRefundReceiptFooter15 = 157
        eRefundReceiptFooter16 = 158
        eRefundReceiptFooterAlign01 = 159
        eRefundReceiptFooterAlign02 = 160
        eRefundReceiptFooterAlign03 = 161
        eRefundReceiptFooterAlign04 = 162
        eRefundReceiptFooterAlign05 = 163
        eRefundReceiptFooterAlign06 = 164
        eRefundReceiptFooterAlign07 = 165
        eRefundReceiptFooterAlign08 = 166
        eRefundReceiptFooterAlign09 = 167
        eRefundReceiptFooterAlign10 = 168
        eRefundReceiptFooterAlign11 = 169
        eRefundReceiptFooterAlign12 = 170
        eRefundReceiptFooterAlign13 = 171
        eRefundReceiptFooterAlign14 = 172
        eRefundReceiptFooterAlign15 = 173
        eRefundReceiptFooterAlign16 = 174
        eRefundReceiptFooterBoldFlag = 175
        eRefundReceiptFooterDBLWidthFlag = 176
        eRefundReceiptFooterDBLHeightFlag = 177
        eYourServerIsTextLine1 = 178
        eDeliveriesWebOrdersPrinterNo = 179
        eCollectionsWebOrdersPrinterNo = 180
        eTimeServer = 181
        eBioMetricScore = 182
        eUnknownPrinterGroup = 183
        eAtTableWebOrdersPrinterNo = 185
        eYourServerIsTextLine2 = 192
        eNOTUSED_ExteralTabPaymentSystem = 193
        eDeliveriesWebOrdersKPNo = 194
        eCollectionsWebOrdersKPNo = 195
        eAtTableWebOrdersKPNo = 196
        eTransactionXMLURL = 197
        eTransactionXMLTimout = 198
        eWebOrdersPollTerminal = 199
        eWebVouchersAPIKey = 214
        eWebVouchersAtEndOfSale = 215
        eWebOrderReceiptCopies = 216
        eFeedBackIDType = 217
        eWIFIManagementType = 218
        ePriceLevelToUseWhenZeroValue = 219
        eEmailReceiptType = 223
        eEmbeddedBarCodeType = 224
        eDialogTimeout = 225
        eMaxBillNo = 226
        ePlayLinkUnitDescription = 227
        eStatusBarTheme = 228
        eKioskOrderNoFontSize = 229
        eKioskOrderNoFontColour = 230
        eJournalBackGroundColour = 231
        eJournalFontColour = 232
        eJournalHilightColour = 233
        eSentToKPColour = 234
        eShowTableInfo = 235
        ePullProgramWhenOffLineDays = 236
        eFeedBackQRCode = 237
        eDontUseDepositsAfterXDaysOfPartyDate = 238
        eNonRoomSalesSiteId = 239
    End Enum

    ''' <summary>
    ''' Keeps the first row seen for each RecordType, which is the lowest ID because rows are read
    ''' in ID order. For example, if IDs 3 and 5 both have type 10, ID 5 is deleted.
    ''' </summary>
    Public Overrides Sub CleanUpRecords(ByVal szAppPath As String)
        Dim sz As String = String.Empty
        Dim objhash As New System.Collections.Hashtable
        Dim alDupKeys As New ArrayList

        If Me.Open("Select * from " & Me.TableName & " order by ID", True) Then
            Do Until Me.EOF
                sz = Me.Fields("RecordType", Nothing)
                ' The hashtable only records which RecordType texts have been seen; every value it
                ' holds is Nothing.
                If objhash.ContainsKey(sz) Then
                    alDupKeys.Add(Me.Fields("ID", Nothing))
                Else
                    objhash.Add(sz, Nothing)
                End If
                Me.MoveNext()
            Loop
        End If

        ' The deletes run only after the scan is closed, one DeleteALL per duplicate ID.
        Me.Close()
        For i = 0 To alDupKeys.Count - 1
            Me.DeleteALL("ID=" & alDupKeys(i))
        Next
    End Sub

    ''' <summary>
    ''' The table name is set on every instance, but the shared collections are built only while
    ''' they are Nothing. A single program entry, eGlobalFlags, is registered with empty names.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.TableName = "OptionsDet"
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eGlobalFlags, String.Empty, String.Empty, 0, False, False, False, True, True, False, True, False, String.Empty, False, String.Empty)
        End If
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("RecordType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "RecordType")
            AddField("StringValue", cFieldInfo.enumdbFieldType.nVarCharField, 0, 150, False, "StringValue")
        End If
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            Dim arrFld(0) As String
            arrFld(0) = "RecordType"
            ' Index 1 is on RecordType, the column every lookup in this class filters on.
            AddIndex(1, arrFld, False)
        End If
    End Sub

    ''' <summary>
    ''' Writes the text for one type and returns True on success. Failure of the open or the update
    ''' triggers a second attempt: the counter goes 1 to 2 after the first failure, then to 3 after
    ''' the second, which ends the loop with False.
    ''' </summary>
    Public Function UpdateDetRec(ByVal eType As eRecordType, ByVal szVal As String) As Boolean
        Dim lInterref As Integer = 1
        Dim bOK As Boolean = False

        ' Nothing is stored as an empty string, so the comparison below never sees Nothing.
        If szVal Is Nothing Then szVal = String.Empty

        Do
            If Me.Open("Select * From " & Me.TableName & " Where RecordType=" & eType, False) Then
                If Not Me.EOF Then
                    Me.Edit()
                Else
                    Me.AddNew()
                    ' RecordType is set only on insert; an existing row already has it.
                    Me.Fields("RecordType", Nothing) = eType
                End If


                ' An unchanged value skips the write and still counts as success.
                If Me.StringValue("StringValue") <> szVal Then
                    Me.Fields("StringValue", Nothing) = szVal
                    bOK = Me.Update()
                Else
                    bOK = True
                End If
            End If
            Me.Close()
            If bOK Then Exit Do
            lInterref = lInterref + 1
        Loop Until lInterref > 2
        Return bOK

    End Function
    ''' <summary>
    ''' The empty override keeps no cache for this table, so values are always read back from the
    ''' database.
    ''' </summary>
    Public Overrides Sub UpdateCache()
    End Sub
    ''' <summary>
    ''' Returns the text for one type, or an empty string when no row exists. Unlike GetValue, it
    ''' leaves the recordset open, in the requested read-only or editable mode.
    ''' </summary>
    Public Function DataValue(ByVal eType As eRecordType, ByVal bReadOnly As Boolean) As String
        Dim szVal As String = String.Empty
        If Me.Open("Select * From " & Me.TableName & " Where RecordType=" & eType, bReadOnly) Then
            If Not Me.EOF Then
                szVal = Me.StringValue("StringValue")
            End If
        End If
        Return szVal
    End Function

    ''' <summary>
    ''' Returns True when a row for the type exists. The recordset is left open on that row for the
    ''' caller to read or edit.
    ''' </summary>
    Public Function FindType(ByVal eType As eRecordType, ByVal bReadOnly As Boolean) As Boolean

        If Me.Open("Select * From " & Me.TableName & " Where RecordType=" & eType, bReadOnly) Then
            Return Not Me.EOF
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Read-only lookup that always closes the recordset and returns an empty string when no row
    ''' exists.
    ''' </summary>
    Public Function GetValue(ByVal eType As eRecordType) As String
        Dim szValue As String = String.Empty

        If Me.Open("Select * From " & Me.TableName & " Where RecordType=" & eType, True) Then
            If Not Me.EOF Then
                szValue = Me.StringValue("StringValue")
            End If
        End If
        Me.Close()
        Return szValue
    End Function
    ''' <summary>
    ''' A missing or empty value gives False; any other text is converted by
    ''' cUtilities.StringToBool.
    ''' </summary>
    Public Function GetValueAsBool(ByVal eType As eRecordType) As Boolean
        Dim bOK As Boolean = False
        Dim szValue As String = String.Empty

        If Me.Open("Select * From " & Me.TableName & " Where RecordType=" & eType, True) Then
            If Not Me.EOF Then
                szValue = Me.StringValue("StringValue")
            End If
        End If
        Me.Close()
        If szValue.Length > 0 Then
            bOK = cUtilities.StringToBool(szValue)
        End If
        Return bOK
    End Function
    ''' <summary>
    ''' CLng conversion whose errors are swallowed: "12" gives 12, "7.5" rounds to 8, and "abc"
    ''' throws and is caught, leaving 0. A missing row also gives 0.
    ''' </summary>
    Public Function GetValueAsLong(ByVal eType As eRecordType) As Long
        Dim lValue As Long = 0
        Dim szValue As String = String.Empty

        If Me.Open("Select * From " & Me.TableName & " Where RecordType=" & eType, True) Then
            If Not Me.EOF Then
                szValue = Me.StringValue("StringValue")
            End If
        End If
        Me.Close()
        If szValue.Length > 0 Then
            Try
                lValue = CLng(szValue)
            Catch ex As Exception

            End Try
        End If
        Return lValue
    End Function
    ''' <summary>
    ''' Same as GetValueAsLong but converts with CInt, so a value beyond the Integer range, such as
    ''' "3000000000", overflows and returns 0.
    ''' </summary>
    Public Function GetValueAsInt(ByVal eType As eRecordType) As Integer
        Dim iValue As Integer = 0
        Dim szValue As String = String.Empty

        If Me.Open("Select * From " & Me.TableName & " Where RecordType=" & eType, True) Then
            If Not Me.EOF Then
                szValue = Me.StringValue("StringValue")
            End If
        End If
        Me.Close()
        If szValue.Length > 0 Then
            Try
                iValue = CInt(szValue)
            Catch ex As Exception

            End Try
        End If
        Return iValue
    End Function
    ''' <summary>
    ''' These overrides hand the shared schema collections built by the first constructor to the
    ''' base recordset.
    ''' </summary>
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

End Class
