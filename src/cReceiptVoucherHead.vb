''' <summary>
''' Maps the ReceiptVoucherHead table onto the cRecordset base and builds its field, program and
''' index metadata once, in shared collections that every instance returns. OnIssueVoucher decides
''' whether a voucher template can be issued at a till. It runs a fixed chain of checks against the
''' head row, the matching VRefCodes row, an in-memory per-location transaction counter, time
''' restrictions and dates. It then takes a fixed code or builds one through GetVoucherCode and
''' loads the detail lines. The remaining members fill list and combo controls or keep a shared
''' cache of head records keyed by VoucherNo.
''' </summary>
Public Class cReceiptVoucherHead
    Inherits cRecordset

    ''' <summary>
    ''' Shared by all instances and filled only by the first constructor call, so their contents are
    ''' fixed for the life of the process after that.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' Maps a Long VoucherNo to a cReceiptVoucherHeadRec. It stays Nothing until Cache,
    ''' UpdateCache, GetCache or FindCache first runs.
    ''' </summary>
    Private Shared m_Cache As System.Collections.Hashtable = Nothing

    ''' <summary>
    ''' Per-location transaction counters keyed by the location string and shared by every instance
    ''' and every voucher number. They live only in memory, so they start again from zero whenever
    ''' the process starts.
    ''' </summary>
    Private Shared m_arrTransCounter As New Hashtable

    ''' <summary>
    ''' One counter per location, created with a count of zero on first use by GetTransCounter.
    ''' </summary>
    Private Class cTransCounterRec
        Public m_szLocation As String
        Public m_lTransCount As Long
    End Class

    ''' <summary>
    ''' Carries the outcome of GetVoucherCode. On success it holds the built code, the NextNo value
    ''' already written back, the VRef and the four-character prefix. On failure only the error flag
    ''' and text are meaningful.
    ''' </summary>
    Private Class cGetVoucherCodeResult
        Public m_bError As Boolean
        Public m_szError As String
        Public m_szVoucherCode As String
        Public m_lNextNo As Long
        Public m_lVRefCode As Long
        Public m_szPreFix As String
    End Class

    ''' <summary>
    ''' IndexInfo, ProgramInfo and FieldInfo return the shared collections as they are, so they are
    ''' Nothing until at least one instance has been constructed.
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

    ''' <summary>
    ''' The table names are set on every instance, but each shared collection is built only while it
    ''' is still Nothing.
    ''' </summary>
    Public Sub New()
        TableName = "ReceiptVoucherHead"
        RenvaDexTableName = "ReceiptVoucherHead"

        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            ' Registers the single program option for this table. The positional flags are passed
            ' through to AddProg unchanged.
            AddProg(cProgramItems.enumProgramOptions.eReceiptVoucherDesign, "Receipt Voucher Design", "frmVoucherDesign", 0, True, True, True, True, False, True, False, False, String.Empty, True, String.Empty)
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            ' Arguments are column name, field type, two numeric size settings and a flag, then an
            ' extra name. For some fields the extra name differs from the column name, as with
            ' Enabled paired with InUse.
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            ' VoucherNo is the only field added with the fifth argument True.
            AddField("VoucherNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, String.Empty)
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, String.Empty)
            AddField("ThisStoreOnly", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, String.Empty)
            AddField("ExpireType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ExpireType")
            AddField("ExpireDate", cFieldInfo.enumdbFieldType.SmallDateTime, 0, 10, False, "ExpireDate")
            AddField("ExpireDays", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ExpireDays")
            AddField("LinkedAdjustment", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "Offset")
            AddField("SubTotalMin", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, String.Empty)
            AddField("RunFromDate", cFieldInfo.enumdbFieldType.SmallDateTime, 0, 10, False, String.Empty)
            AddField("RunToDate", cFieldInfo.enumdbFieldType.SmallDateTime, 0, 10, False, String.Empty)
            AddField("PrintBarcode", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, String.Empty)
            AddField("Enabled", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "InUse")
            AddField("BasketGroup", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "IssueOnBasket")
            AddField("IssueQtyPerBasketUsed", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            AddField("MaxVouchersPerLocation", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            AddField("IssueMaxSpend", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, String.Empty)
            AddField("IssueOnTransactionCount", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "IssueOnTransactionCount")
            AddField("VoucherMethod", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            AddField("VoucherType", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            AddField("OffsetValue", cFieldInfo.enumdbFieldType.NumericField, 2, 6, False, String.Empty)
            AddField("IssueType", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            AddField("TimesAllowed", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty) '(Only Used Type 0 User)
            AddField("TimesAllowedRule", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty) '(UI OPT) 0 - Absolute 1 = Per User
            AddField("VoucherCode", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False, String.Empty)
            AddField("BarCodeType", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            ' AddIndex takes an array of column names, so even a one-column index on VoucherNo
            ' needs a one-element array.
            Dim arrFields(0) As String
            arrFields(0) = "VoucherNo"
            AddIndex(1, arrFields, False)
        End If
    End Sub

    ''' <summary>
    ''' A positive template number filters on VoucherNo. Zero or a negative number calls the string
    ''' overload with an empty filter instead. The result is whatever that overload returns.
    ''' </summary>
    Public Overloads Function Find(ByVal lTemplateNo As Long) As Boolean
        If lTemplateNo > 0 Then
            Find = Find("VoucherNo=" & lTemplateNo, False)
        Else
            Find = Find("", False)
        End If
        Return Find
    End Function

    ''' <summary>
    ''' Returns the live shared record for the location, creating it at zero the first time. A
    ''' positive iInc is added before returning, while zero or a negative value only reads. For
    ''' example, three calls for the same location with iInc 1 leave the count at 3.
    ''' </summary>
    Private Function GetTransCounter(ByVal szLocation As String, ByVal iInc As Integer) As cTransCounterRec
        Dim oC As cTransCounterRec
        If Not m_arrTransCounter.ContainsKey(szLocation) Then
            oC = New cTransCounterRec
            oC.m_szLocation = szLocation
            m_arrTransCounter.Add(szLocation, oC)
        Else
            oC = CType(m_arrTransCounter.Item(szLocation), cTransCounterRec)
        End If
        If iInc > 0 Then
            oC.m_lTransCount += iInc
        End If
        Return oC
    End Function

    ''' <summary>
    ''' Sets the count back to zero only for a location already seen. An unknown location is ignored
    ''' rather than added.
    ''' </summary>
    Private Sub ResetTransCounter(ByVal szLocation As String)
        If m_arrTransCounter.ContainsKey(szLocation) Then
            CType(m_arrTransCounter.Item(szLocation), cTransCounterRec).m_lTransCount = 0
        End If
    End Sub


    ''' <summary>
    ''' Reads the VRefCodes row for this location, till and voucher number, bumps NextNo and writes
    ''' it back before building the code. Every successful call therefore uses up one number, even
    ''' if the caller then throws the code away. The row must already exist; this method never
    ''' creates it.
    ''' </summary>
    Private Function GetVoucherCode(ByVal szCompanyCode As String, ByVal szLocation As String, ByVal iTerminalNo As Integer, ByVal lVoucherNo As Long) As cGetVoucherCodeResult
        Dim oResult As New cGetVoucherCodeResult
        Dim oVRefCodes As New cVRefCodes
        Dim c As Char

        oResult.m_szError = String.Empty
        oResult.m_szVoucherCode = String.Empty
        oResult.m_szPreFix = String.Empty

        ' Single quotes in the location are doubled so the value stays inside the SQL string
        ' literal. The till and voucher numbers are numeric and go in unquoted.
        If oVRefCodes.Open("Select * From VRefCodes Where Location='" & Replace(szLocation, "'", "''") & "' AND Till=" & iTerminalNo & " AND VoucherNo=" & lVoucherNo, False) Then

            If Not oVRefCodes.EOF Then
                oResult.m_lVRefCode = oVRefCodes.LongValue("VRef")
                ' The stored NextNo is the last number handed out, so the value written back is
                ' also the number used in this code.
                oResult.m_lNextNo = oVRefCodes.LongValue("NextNo") + 1
                oVRefCodes.Edit()
                oVRefCodes.Fields("NextNo") = oResult.m_lNextNo
                ' If Update fails, m_lNextNo still holds the incremented value, but the error flag
                ' stops any code being built from it.
                If oVRefCodes.Update() Then
                    oResult.m_bError = False
                    oResult.m_szError = String.Empty
                Else
                    oResult.m_bError = True
                    oResult.m_szError = "Failed To Update VRefCodes"
                End If
            Else
                oResult.m_bError = True
                oResult.m_szError = "Need To Get VREF From Renvadex"
            End If

        Else
            oResult.m_bError = True
            oResult.m_szError = "Failed To Open VRefCodes"
        End If

        ' Runs on every path, including when Open failed.
        oVRefCodes.Close()
        oVRefCodes = Nothing

        ' The code is built only when NextNo and VRef are both above zero. If VRef is zero or less
        ' with no error set, the result comes back with an error and an empty code.
        If Not (oResult.m_bError) AndAlso oResult.m_lNextNo > 0 AndAlso oResult.m_lVRefCode > 0 Then
            Dim szVRef As String = oResult.m_lVRefCode.ToString
            Dim szNext As String = oResult.m_lNextNo.ToString

            ' The prefix is the company code read from right to left, with each '0' turned into
            ' '9', stopping at four characters. For example, "A102" becomes 2, 9, 1, A, giving
            ' "291A". A shorter code such as "50" gives "95", which the next step pads to "9995".
            For i As Integer = szCompanyCode.Length To 1 Step -1
                c = szCompanyCode(i - 1)
                If c = "0" Then c = "9"
                oResult.m_szPreFix = oResult.m_szPreFix & c
                If oResult.m_szPreFix.Length = 4 Then Exit For
            Next
            ' An empty company code leaves the loop with nothing, so the prefix becomes "9999".
            If oResult.m_szPreFix.Length < 4 Then oResult.m_szPreFix = oResult.m_szPreFix.PadLeft(4, "9"c)
            ' Only short numbers are padded, so 4 becomes "004" while 1000 stays "1000", and the
            ' total code length grows once NextNo passes 999.
            If szNext.Length < 3 Then szNext = szNext.PadLeft(3, "0"c)
            ' The digit count of VRef sits between the prefix and VRef so the parts can be split
            ' again. With prefix "291A", VRef 57 and NextNo 4, the code is "291A" & "2" & "57" &
            ' "004", which is "291A257004".
            oResult.m_szVoucherCode = oResult.m_szPreFix & szVRef.Length & szVRef & szNext
        ElseIf Not (oResult.m_bError) Then
            oResult.m_bError = True
            oResult.m_szError = "Invalid VRefCodes Entry"
        End If

        Return oResult
    End Function

    ''' <summary>
    ''' Each check that fails sets m_bError and m_szError, and every later step is guarded on that
    ''' flag, so only the first failure is reported. Expected problems come back in the result
    ''' rather than as exceptions. On success the result holds the offset settings, the expiry date
    ''' parts, a voucher code and the detail lines.
    ''' </summary>
    Public Function OnIssueVoucher(ByVal szCompanyCode As String, ByVal iTerminalNo As Integer, ByVal lVoucherNo As Long, ByVal szLocation As String, ByVal lCustomerNo As Long, ByVal iDay As Integer, ByVal iMonth As Integer, ByVal iYear As Integer, ByVal iHour As Integer, ByVal iMin As Integer, ByVal iPrintCount As Integer) As cOnIssueVoucherResult

        Dim oResult As New cOnIssueVoucherResult
        oResult.m_szError = String.Empty
        oResult.m_bError = False

        ' A separate instance is opened so that this instance's own recordset and position are
        ' left alone.
        Dim oVoucher As New cReceiptVoucherHead
        Dim oTimeRestrictions As New cTimeRestrictions
        Dim oREC As cReceiptVoucherHeadRec

        If oVoucher.Open("Select * From ReceiptVoucherHead Where VoucherNo=" & lVoucherNo, False) Then

            If Not oVoucher.EOF Then

                If Not (oResult.m_bError) Then

                    oREC = New cReceiptVoucherHeadRec
                    ' Copies the head row into a typed record, which most later checks read from.
                    oREC.InitFromDatabase(oVoucher)

                    If oREC.m_bEnabled Then
                        Dim oVRefCodes As New cVRefCodes
                        ' This is the same VRefCodes row that GetVoucherCode later increments.
                        ' Here it is only read, for the used and issued counts.
                        If oVRefCodes.Open("Select * From VRefCodes Where Location='" & Replace(szLocation, "'", "''") & "' AND Till=" & iTerminalNo & " AND VoucherNo=" & lVoucherNo, False) Then
                            If Not oVRefCodes.EOF Then
                                ' Remaining uses equal TimesAllowed minus UsedCount; for example,
                                ' 3 allowed and 3 used leaves 0. The limit applies only when
                                ' TimesAllowed is above zero, so zero means unlimited and a
                                ' negative remainder is ignored.
                                oResult.m_lRemain = (oREC.m_lRedemptionTimesAllowed - oVRefCodes.LongValue("UsedCount"))
                                ' Kept for the MaxVouchersPerLocation check further down. This
                                ' method never changes IssuedCount.
                                oResult.m_lIssuedCount = oVRefCodes.LongValue("IssuedCount")
                                If oREC.m_lRedemptionTimesAllowed > 0 AndAlso oResult.m_lRemain < 1 Then
                                    oResult.m_bError = True
                                    oResult.m_szError = "Voucher Used Maximum Times"
                                End If
                            Else
                                oResult.m_bError = True
                                oResult.m_szError = "No VREF From RenvaDex"
                            End If
                        Else
                            oResult.m_bError = True
                            oResult.m_szError = "Failed To Open VRefCodes"
                        End If
                        ' Closed on every path, even after a failed Open.
                        oVRefCodes.Close()
                        oVRefCodes = Nothing
                    Else
                        oResult.m_szError = "Voucher Not Enabled"
                        oResult.m_bError = True
                    End If

                    If Not (oResult.m_bError) Then
                        ' With a positive setting, each call that gets this far counts one
                        ' transaction for the location, including calls that are then refused.
                        ' With a setting of 3, the first two calls fail with "Issue On Transaction
                        ' Count" and the third passes because 3 is not below 3.
                        oResult.m_lIssueOnTransCount = oREC.m_iIssueOnTransactionCount
                        If oResult.m_lIssueOnTransCount > 0 Then
                            Dim oC As cTransCounterRec = GetTransCounter(szLocation, 1)
                            ' The counter is keyed only by location, so transactions counted for
                            ' one voucher number also count toward any other voucher number at
                            ' that location.
                            If oC.m_lTransCount < oResult.m_lIssueOnTransCount Then
                                oResult.m_szError = "Issue On Transaction Count"
                                oResult.m_bError = True
                            End If
                        End If
                    End If

                    If Not (oResult.m_bError) Then

                        ' The counter is zeroed as soon as these early checks pass, even when the
                        ' setting is zero. Because this happens before the date, limit and code
                        ' checks, an issue that fails later still starts the count again from
                        ' zero.
                        ResetTransCounter(szLocation)

                        oResult.m_lOffset = oREC.m_lOffset
                        oResult.m_eOffsetType = oREC.m_eVoucherType
                        oResult.m_dVal = oREC.m_dOffsetValue
                        oResult.m_eIssueType = oREC.m_eIssueType
                        oResult.m_eVoucherMethod = oREC.m_eVoucherMethod
                        oResult.m_eVoucherExpireType = oREC.m_eExpireType


                        ' A voucher with no positive linked offset is refused with "No Offset
                        ' Configured".
                        If oResult.m_lOffset > 0 Then
                            ' When this returns False, nothing else is checked. The result returns
                            ' with an error and no voucher code.
                            If oTimeRestrictions.IsAllowed(cTimeRestrictionsRec.eNumRestrictionTypes.eReceiptVoucherIssue, lVoucherNo) Then

                                ' Loyalty-only vouchers need a customer number of at least 1.
                                If oResult.m_eVoucherMethod = cReceiptVoucherHeadRec.eVoucherMethod.eLoyaltyCustomers AndAlso lCustomerNo < 1 Then
                                    oResult.m_bError = True
                                    oResult.m_szError = "Customer Required"
                                End If

                                If Not (oResult.m_bError) Then

                                    Dim dTransDate As DateTime
                                    Try
                                        ' An impossible date, such as day 31 in a 30-day month,
                                        ' makes the DateTime constructor throw. The exception
                                        ' message becomes the error text. The date has no time
                                        ' part, so the later comparisons work on whole days.
                                        dTransDate = New DateTime(iYear, iMonth, iDay)
                                    Catch Ex As Exception
                                        oResult.m_bError = True
                                        oResult.m_szError = Ex.Message
                                    End Try

                                    If Not (oResult.m_bError) Then

                                        ' dtExpire keeps the DateTime default, year 1, for any
                                        ' expire type other than the two handled cases. The year
                                        ' test below then skips expiry entirely, so "never expire"
                                        ' needs no case of its own.
                                        Dim dtExpire As DateTime
                                        Select Case oResult.m_eVoucherExpireType
                                            Case cReceiptVoucherHeadRec.eExpireType.eSetExpireDate
                                                Try
                                                    dtExpire = oREC.m_dtExpireDate
                                                Catch ex As Exception
                                                    oResult.m_szError = "Error Setting Expire Date"
                                                    oResult.m_bError = True
                                                End Try

                                            Case cReceiptVoucherHeadRec.eExpireType.eDaysAfterIssue
                                                ' Days-after-issue expiry counts from the
                                                ' transaction date passed in. For example, ValidDays
                                                ' 30 gives the transaction day plus 30 days.
                                                dtExpire = dTransDate.AddDays(oREC.m_iValidDays)
                                        End Select

                                        ' A year above 1900 is taken to mean a real date. The
                                        ' expiry parts are filled in before the expired test, so
                                        ' they are returned even when the voucher is then refused.
                                        If dtExpire.Year > 1900 Then
                                            oResult.m_iExpireYear = dtExpire.Year
                                            oResult.m_iExpireMonth = dtExpire.Month
                                            oResult.m_iExpireDay = dtExpire.Day
                                            ' A strict comparison, so a transaction dated on an
                                            ' expiry at midnight is still accepted.
                                            If dTransDate > dtExpire Then
                                                oResult.m_szError = "This Voucher Is Expired"
                                                oResult.m_bError = True
                                            End If
                                        End If

                                    End If

                                    If Not (oResult.m_bError) Then

                                        If oREC.m_eVoucherMethod = cReceiptVoucherHeadRec.eVoucherMethod.eLoyaltyCustomers AndAlso lCustomerNo = 0 Then
                                            oResult.m_szError = "Loyalty Customers Only"
                                            oResult.m_bError = True
                                        End If

                                        If Not (oResult.m_bError) Then

                                            ' RunFromDate and RunToDate use the same
                                            ' year-above-1900 test for "set". Both boundaries are
                                            ' inclusive, because only dates strictly before the
                                            ' start or strictly after the end are refused.
                                            If oREC.m_dtRunFromDate.Year > 1900 Then
                                                If DateTime.Compare(dTransDate, oREC.m_dtRunFromDate) < 0 Then
                                                    oResult.m_szError = "Not Active Until " & cUtilities.FormatDateString(oREC.m_dtRunFromDate, False, "/")
                                                    oResult.m_bError = True
                                                End If
                                            End If

                                            If Not (oResult.m_bError) Then
                                                If oREC.m_dtRunToDate.Year > 1900 Then
                                                    If DateTime.Compare(dTransDate, oREC.m_dtRunToDate) > 0 Then
                                                        oResult.m_szError = "Only Active Until " & cUtilities.FormatDateString(oREC.m_dtRunToDate, False, "/")
                                                        oResult.m_bError = True
                                                    End If
                                                End If
                                            End If

                                            If Not (oResult.m_bError) Then

                                                If oREC.m_iMaxVouchersPerLocation > 0 Then
                                                    ' The issued count must stay below the maximum. For
                                                    ' example, with a maximum of 5, an IssuedCount of 5
                                                    ' refuses the issue. A maximum of zero or less means
                                                    ' no limit.
                                                    If oResult.m_lIssuedCount >= oREC.m_iMaxVouchersPerLocation Then
                                                        oResult.m_szError = "Maximum Vouchers Issued"
                                                        oResult.m_bError = True
                                                    End If
                                                End If

                                                If Not (oResult.m_bError) Then

                                                    oResult.m_szVoucherCode = String.Empty

                                                    ' Fixed issue takes the code stored on the record.
                                                    ' AutoIssue uses the stored code only when
                                                    ' BarCodeType is the fixed type, otherwise the code
                                                    ' stays empty. Loyalty never sets a code, so it
                                                    ' always falls through to generation.
                                                    Select Case oResult.m_eIssueType
                                                        Case cReceiptVoucherHeadRec.eVoucherIssueType.eFixed
                                                            If oREC.VoucherCode.Length > 0 Then
                                                                oResult.m_szVoucherCode = oREC.VoucherCode
                                                            Else
                                                                oResult.m_szError = "No Voucher Code Specified"
                                                                oResult.m_bError = True
                                                            End If

                                                        Case cReceiptVoucherHeadRec.eVoucherIssueType.eAutoIssue
                                                            ' These tests read the raw columns from the opened
                                                            ' recordset rather than from oREC.
                                                            If oVoucher.LongValue("BarCodeType") = cReceiptVoucherHeadRec.eBarCodeType.eFixed Then
                                                                If oVoucher.StringValue("VoucherCode").Length > 0 Then
                                                                    ' A stored fixed code cannot be combined with an
                                                                    ' expiry counted from the issue day; that pairing is
                                                                    ' refused.
                                                                    If oVoucher.LongValue("ExpireType") = cReceiptVoucherHeadRec.eExpireType.eDaysAfterIssue Then
                                                                        oResult.m_szError = "Cannot Have Fixed Voucher Code With Days After Issue Set"
                                                                        oResult.m_bError = True
                                                                    Else
                                                                        oResult.m_szVoucherCode = oVoucher.StringValue("VoucherCode")
                                                                    End If
                                                                Else
                                                                    oResult.m_szError = "No Voucher Code Specified"
                                                                    oResult.m_bError = True
                                                                End If
                                                            End If
                                                        Case cReceiptVoucherHeadRec.eVoucherIssueType.eLoyalty
                                                    End Select

                                                    If Not (oResult.m_bError) Then

                                                        If Not (oResult.m_bError) Then
                                                            ' An empty code at this point means one is generated
                                                            ' from VRefCodes, and m_bGenerated marks that the
                                                            ' code came from the counter rather than from the
                                                            ' record.
                                                            If oResult.m_szVoucherCode.Length = 0 Then
                                                                Dim [oR] As cGetVoucherCodeResult = GetVoucherCode(szCompanyCode, szLocation, iTerminalNo, lVoucherNo)
                                                                If Not [oR].m_bError Then
                                                                    oResult.m_bGenerated = True
                                                                    oResult.m_szVoucherCode = [oR].m_szVoucherCode
                                                                Else
                                                                    oResult.m_szError = [oR].m_szError
                                                                    oResult.m_bError = True
                                                                End If
                                                            Else
                                                                If Not (oResult.m_bError) Then

                                                                    ' When a fixed code is already set, the redemption
                                                                    ' limit is checked again before GetVoucherCode is
                                                                    ' called.
                                                                    If oREC.m_lRedemptionTimesAllowed > 0 Then
                                                                        If oResult.m_lRemain < 1 Then
                                                                            oResult.m_bError = True
                                                                            oResult.m_szError = "Voucher Used Maximum Times"
                                                                        End If
                                                                    End If

                                                                    If Not (oResult.m_bError) Then

                                                                        ' Only the error from this call is used and the
                                                                        ' generated code is discarded. The call still
                                                                        ' increments NextNo in VRefCodes, and a failure
                                                                        ' there, such as a missing row, refuses the issue.
                                                                        Dim [oR] As cGetVoucherCodeResult = GetVoucherCode(szCompanyCode, szLocation, iTerminalNo, lVoucherNo)
                                                                        If [oR].m_bError Then
                                                                            oResult.m_szError = [oR].m_szError
                                                                            oResult.m_bError = True
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        End If

                                                        If Not (oResult.m_bError) Then

                                                            Dim oVD As New cReceiptVoucherDetail
                                                            Dim iPtr As Integer
                                                            ' Detail lines are read in LineNum order, which
                                                            ' becomes the array order.
                                                            If oVD.Open("Select * From ReceiptVoucherDetail Where VoucherNo=" & lVoucherNo & " Order By LineNum", False) Then
                                                                While Not oVD.EOF
                                                                    ' The first row allocates a one-element array and
                                                                    ' each later row grows it by one while keeping
                                                                    ' earlier entries. With no detail rows, m_arrDetails
                                                                    ' is not assigned by this loop.
                                                                    If iPtr = 0 Then
                                                                        ReDim oResult.m_arrDetails(iPtr)
                                                                    Else
                                                                        ReDim Preserve oResult.m_arrDetails(iPtr)
                                                                    End If
                                                                    oResult.m_arrDetails(iPtr) = New cReceiptVoucherDetailRec
                                                                    oResult.m_arrDetails(iPtr).InitFromDatabase(oVD)
                                                                    iPtr += 1
                                                                    oVD.MoveNext()
                                                                End While
                                                            Else
                                                                oResult.m_bError = True
                                                                ' The error text includes the description of the
                                                                ' recordset's last error.
                                                                oResult.m_szError = "Failed To Open VouchersDet: " & oVD.GetLastError.Description
                                                            End If

                                                            oVD.Close()
                                                            oVD = Nothing

                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Else
                                oResult.m_szError = "Outside Allowed Issue Time"
                                oResult.m_bError = True
                            End If

                        Else
                            oResult.m_szError = "No Offset Configured"
                            oResult.m_bError = True
                        End If

                    End If

                End If
            Else
                oResult.m_szError = "Voucher Does Not Exist"
                oResult.m_bError = True
            End If

        Else
            oResult.m_szError = "Failed To Open Vouchers"
            oResult.m_bError = True
        End If

        ' Closed on every path, including when Open failed.
        oVoucher.Close()
        oVoucher = Nothing

        Return oResult
    End Function

    ''' <summary>
    ''' Lists VoucherNo and Description using the filter text from MakeFilter, which goes straight
    ''' after the table name. Rows with VoucherNo zero or less are skipped. ItemData holds VoucherNo
    ''' so a selection can be passed back to Find. The recordset is closed only when Open succeeded.
    ''' </summary>
    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
        objView.ClearItems()
        Dim oItem As CustomControl.RoundedListview.RoundedListViewItem
        Dim szSQLFilter As String = Me.MakeFilter(szFilterField, szFilter)
        Dim szOrderBy As String = "VoucherNo"
        If Open("SELECT VoucherNo,Description FROM " & TableName & szSQLFilter & " ORDER BY " & szOrderBy, True) Then
            While Not (EOF)
                If Fields(szOrderBy) > 0 Then
                    oItem = New CustomControl.RoundedListview.RoundedListViewItem
                    oItem.Text(1, 1) = Fields(szOrderBy)
                    oItem.Text(2, 1) = Fields("Description")
                    oItem.ItemData = Fields(szOrderBy)
                    objView.AddItem(oItem)
                End If
                MoveNext()
            End While
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Fills the list the same way, without a filter. It returns True even when Open fails and the
    ''' list stays empty.
    ''' </summary>
    Public Function InitListView(ByVal objView As CustomControl.ListBoxEx) As Boolean
        objView.Items.Clear()
        If Open("SELECT VoucherNo,Description FROM " & TableName & " ORDER BY VoucherNo", True) Then

            While Not (EOF)

                If Fields("VoucherNo") > 0 Then
                    Dim oListItem As New CustomControl.ListBoxEx.ListBoxExItem
                    oListItem.Text(1, 1) = Fields("VoucherNo")
                    oListItem.Text(2, 1) = Fields("Description")
                    oListItem.ItemData = Fields("VoucherNo")
                    objView.Items.Add(oListItem)
                End If
                MoveNext()
            End While
            Close()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Each init…combo method clears the control first, so repeated calls do not duplicate items,
    ''' and brackets the refill with BeginUpdate and EndUpdate. These items carry eExpireType
    ''' values, the same values OnIssueVoucher switches on for expiry.
    ''' </summary>
    Public Shared Sub initExpireTypecombo(ByVal objCombo As CustomControl.ComboBoxEx)
        objCombo.BeginUpdate()
        objCombo.Items.Clear()
        objCombo.AddCol(1, 400)
        Dim oItem As New CustomControl.ComboBoxExItem

        oItem.Text(1) = "Never Expire"
        oItem.ItemData = cReceiptVoucherHeadRec.eExpireType.eDontExpire
        objCombo.Items.Add(oItem)

        oItem = New CustomControl.ComboBoxExItem
        oItem.Text(1) = "Set Date"
        oItem.ItemData = cReceiptVoucherHeadRec.eExpireType.eSetExpireDate
        objCombo.Items.Add(oItem)

        oItem = New CustomControl.ComboBoxExItem
        oItem.Text(1) = "Days After Issue"
        oItem.ItemData = cReceiptVoucherHeadRec.eExpireType.eDaysAfterIssue
        objCombo.Items.Add(oItem)

        objCombo.EndUpdate()
    End Sub

    ''' <summary>
    ''' ItemData holds eVoucherMethod values. OnIssueVoucher compares the loyalty value to decide
    ''' whether a customer number is required.
    ''' </summary>
    Public Shared Sub initVoucherMethodcombo(ByVal objCombo As CustomControl.ComboBoxEx)
        objCombo.BeginUpdate()
        objCombo.Items.Clear()
        objCombo.AddCol(1, 400)
        Dim oItem As New CustomControl.ComboBoxExItem

        oItem.Text(1) = "Unknown"
        oItem.ItemData = cReceiptVoucherHeadRec.eVoucherMethod.eUnknown
        objCombo.Items.Add(oItem)

        oItem = New CustomControl.ComboBoxExItem
        oItem.Text(1) = "All Customers"
        oItem.ItemData = cReceiptVoucherHeadRec.eVoucherMethod.eAllCustomers
        objCombo.Items.Add(oItem)

        oItem = New CustomControl.ComboBoxExItem
        oItem.Text(1) = "Loyalty Customers"
        oItem.ItemData = cReceiptVoucherHeadRec.eVoucherMethod.eLoyaltyCustomers
        objCombo.Items.Add(oItem)

        objCombo.EndUpdate()
    End Sub

    ''' <summary>
    ''' ItemData holds eBarCodeType values. OnIssueVoucher compares the stored BarCodeType column
    ''' with the fixed value when the issue type is AutoIssue.
    ''' </summary>
    Public Shared Sub initVoucherCodeTypeCombo(ByVal objCombo As CustomControl.ComboBoxEx)
        objCombo.BeginUpdate()
        objCombo.Items.Clear()
        objCombo.AddCol(1, 400)
        Dim oItem As New CustomControl.ComboBoxExItem

        oItem.Text(1) = "Auto Generate"
        oItem.ItemData = cReceiptVoucherHeadRec.eBarCodeType.eAutoGenerate
        objCombo.Items.Add(oItem)

        oItem = New CustomControl.ComboBoxExItem
        oItem.Text(1) = "Fixed"
        oItem.ItemData = cReceiptVoucherHeadRec.eBarCodeType.eFixed
        objCombo.Items.Add(oItem)

        objCombo.EndUpdate()
    End Sub

    ''' <summary>
    ''' ItemData holds eVoucherRedemptionAllowedType values, listed in the order Everyone, then Per
    ''' Customer.
    ''' </summary>
    Public Shared Sub initTimeAllowedRulecombo(ByVal objCombo As CustomControl.ComboBoxEx)
        objCombo.BeginUpdate()
        objCombo.Items.Clear()
        objCombo.AddCol(1, 400)
        Dim oItem As New CustomControl.ComboBoxExItem

        oItem.Text(1) = "Everyone"
        oItem.ItemData = cReceiptVoucherHeadRec.eVoucherRedemptionAllowedType.eEveryone
        objCombo.Items.Add(oItem)

        oItem = New CustomControl.ComboBoxExItem
        oItem.Text(1) = "Per Customer"
        oItem.ItemData = cReceiptVoucherHeadRec.eVoucherRedemptionAllowedType.ePerCustomer
        objCombo.Items.Add(oItem)

        objCombo.EndUpdate()
    End Sub

    ''' <summary>
    ''' ItemData holds eVoucherIssueType values, the three cases OnIssueVoucher selects on when
    ''' choosing a voucher code.
    ''' </summary>
    Public Shared Sub initIssueTypeCombo(ByVal objCombo As CustomControl.ComboBoxEx)
        objCombo.BeginUpdate()
        objCombo.Items.Clear()
        objCombo.AddCol(1, 400)
        Dim oItem As New CustomControl.ComboBoxExItem

        oItem.Text(1) = "Fixed"
        oItem.ItemData = cReceiptVoucherHeadRec.eVoucherIssueType.eFixed
        objCombo.Items.Add(oItem)

        oItem = New CustomControl.ComboBoxExItem
        oItem.Text(1) = "AutoIssue"
        oItem.ItemData = cReceiptVoucherHeadRec.eVoucherIssueType.eAutoIssue
        objCombo.Items.Add(oItem)

        oItem = New CustomControl.ComboBoxExItem
        oItem.Text(1) = "Loyalty"
        oItem.ItemData = cReceiptVoucherHeadRec.eVoucherIssueType.eLoyalty
        objCombo.Items.Add(oItem)

        objCombo.EndUpdate()
    End Sub

    ''' <summary>
    ''' ItemData holds eVoucherType values, which OnIssueVoucher returns as m_eOffsetType.
    ''' </summary>
    Public Shared Sub initVoucherTypeCombo(ByVal objCombo As CustomControl.ComboBoxEx)

        objCombo.BeginUpdate()
        objCombo.Items.Clear()
        objCombo.AddCol(1, 400)
        Dim oItem As New CustomControl.ComboBoxExItem

        oItem.Text(1) = "Adjustment"
        oItem.ItemData = cReceiptVoucherHeadRec.eVoucherType.eAdjustment
        objCombo.Items.Add(oItem)

        oItem = New CustomControl.ComboBoxExItem
        oItem.Text(1) = "Media"
        oItem.ItemData = cReceiptVoucherHeadRec.eVoucherType.eMedia
        objCombo.Items.Add(oItem)

        oItem = New CustomControl.ComboBoxExItem
        oItem.Text(1) = "PLU"
        oItem.ItemData = cReceiptVoucherHeadRec.eVoucherType.ePLU
        objCombo.Items.Add(oItem)

        objCombo.EndUpdate()
    End Sub

    ''' <summary>
    ''' Tag holds VoucherNo and the description goes in the first subitem. Unlike the other list
    ''' fillers, Close runs even when Open fails, and EndUpdate always pairs with the BeginUpdate
    ''' above.
    ''' </summary>
    Public Sub InitListView(ByVal objView As ListView)
        objView.Items.Clear()
        objView.BeginUpdate()
        If Open("SELECT VoucherNo,Description FROM " & TableName & " ORDER BY VoucherNo", True) Then
            While Not (EOF)
                If Fields("VoucherNo") > 0 Then
                    Dim oItem As New ListViewItem
                    oItem.Text = CType(Fields("VoucherNo"), String)
                    oItem.Tag = Fields("VoucherNo")
                    oItem.SubItems.Add(CType(Fields("Description"), String))
                    objView.Items.Add(oItem)
                End If
                MoveNext()
            End While
        End If
        Close()
        objView.EndUpdate()
    End Sub

    ''' <summary>
    ''' Builds a two-column combo of number and description. When szNoneText is not empty, a first
    ''' row with 0 in ItemData stands for no selection. Vouchers are added only when VoucherNo is
    ''' above zero, so 0 never clashes with a real voucher.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, ByVal szNoneText As String)
        objCombo.BeginUpdate()
        objCombo.Items.Clear()
        objCombo.AddCol(1, 25)
        objCombo.AddCol(2, 400)
        Dim oItem As CustomControl.ComboBoxExItem

        If szNoneText <> "" Then
            oItem = New CustomControl.ComboBoxExItem
            oItem.Text(1) = 0
            oItem.Text(2) = szNoneText
            oItem.ItemData = 0
            ' ItemData2 is set only on the none row.
            oItem.ItemData2 = 0
            objCombo.Items.Add(oItem)
        End If

        If Open("SELECT VoucherNo,Description FROM " & TableName & " ORDER BY VoucherNo", True) Then
            While Not (EOF)
                If Fields("VoucherNo") > 0 Then
                    oItem = New CustomControl.ComboBoxExItem
                    oItem.Text(1) = Fields("VoucherNo")
                    oItem.Text(2) = Fields("Description")
                    oItem.ItemData = Fields("VoucherNo")
                    objCombo.Items.Add(oItem)
                End If
                MoveNext()
            End While
        End If
        Close()
        objCombo.EndUpdate()
    End Sub

    '************** Cache Methods **************

    Public Overrides Sub Cache()
        ' Clearing the existing table, instead of replacing it, keeps the same shared object. Rows
        ' are loaded through this instance's own Open and Close, so anything this instance had
        ' open is not kept.
        If m_Cache Is Nothing Then
            m_Cache = New System.Collections.Hashtable
        Else
            m_Cache.Clear()
        End If
        If Open("Select * from " & TableName & " Order By VoucherNo", True) Then
            Do Until EOF()
                ' UpdateCache reads the current row, so it must run before MoveNext.
                UpdateCache()
                Me.MoveNext()
            Loop
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Builds the cache on first use and returns a shallow copy. Adding or removing keys on the
    ''' copy leaves the shared cache alone, but the record objects inside are the same instances.
    ''' </summary>
    Public ReadOnly Property GetCache() As System.Collections.Hashtable
        Get
            If (m_Cache Is Nothing) Then
                Cache()
            End If
            If Not m_Cache Is Nothing Then
                Return CType(m_Cache.Clone(), System.Collections.Hashtable)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Copies the cache into a SortedList, ordered by the Long VoucherNo keys. It returns Nothing,
    ''' rather than an empty list, when the cache holds no records.
    ''' </summary>
    Public ReadOnly Property SortedCache() As System.Collections.SortedList
        Get
            Dim oHT As System.Collections.Hashtable = GetCache
            Dim oSL As System.Collections.SortedList = Nothing
            If Not oHT Is Nothing Then
                Dim oEnumerator As System.Collections.IDictionaryEnumerator = oHT.GetEnumerator
                Do While oEnumerator.MoveNext
                    Dim oI As System.Collections.DictionaryEntry = oEnumerator.Current
                    If oSL Is Nothing Then oSL = New System.Collections.SortedList
                    oSL.Add(oI.Key, oI.Value)
                Loop
            End If
            Return oSL
        End Get
    End Property

    ''' <summary>
    ''' Keys are Long VoucherNo values, so a lookup matches only when the Long passed in equals a
    ''' stored VoucherNo. The live cached record is returned, not a copy, and Nothing is returned
    ''' when there is no match.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Long) As cReceiptVoucherHeadRec
        If m_Cache Is Nothing Then
            Cache()
        End If
        If m_Cache.ContainsKey(lOffset) Then
            Return CType(m_Cache(lOffset), cReceiptVoucherHeadRec)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The string key is converted to Long to match how UpdateCache stores keys. A non-numeric
    ''' string makes CType throw. A Nothing or empty key, or a cache not yet built, does nothing.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If Not (szKey Is Nothing) Then
            If szKey.Length > 0 AndAlso Not (m_Cache Is Nothing) Then
                Dim lID As Long = CType(szKey, Long)
                If m_Cache.Contains(lID) Then
                    m_Cache.Remove(lID)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' VoucherNo as text, the form RemoveCacheRec converts back to Long.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return CType(Fields("VoucherNo"), String)
        End Get
    End Property

    ''' <summary>
    ''' Stores the current row under its VoucherNo. An existing record is refreshed in place, so
    ''' anyone holding it from FindCache or GetCache sees the new values. A new VoucherNo gets a new
    ''' record.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim lID As Long = CType(Fields("VoucherNo"), Long)

        If m_Cache Is Nothing Then
            m_Cache = New System.Collections.Hashtable
        End If

        Dim oIT As cReceiptVoucherHeadRec
        If Not m_Cache Is Nothing Then
            If m_Cache.ContainsKey(lID) Then
                oIT = CType(m_Cache(lID), cReceiptVoucherHeadRec)
            Else
                oIT = New cReceiptVoucherHeadRec
                m_Cache.Add(lID, oIT)
            End If
            oIT.InitFromDatabase(Me)
        End If
    End Sub

    '************** End Of Cache Methods **************

End Class
