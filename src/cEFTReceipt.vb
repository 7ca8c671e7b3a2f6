' Holds the data for one card-payment receipt. The data is filled either by DecodeXML from a
' "VoucherDetails" XML message or by setting the fields and properties directly. DecodeXML copies
' each child element into a same-named public field, derives the receipt-type and transaction-type
' enums, and splits the header and footer text into line lists. Most string properties read those
' same fields and return an empty string in place of Nothing, so printing code needs no null
' checks. The date, time, expiry and effective-date getters reformat the stored raw text on every
' read rather than keeping a formatted copy.
Imports System.Xml

Public Class cEFTReceipt
    ''' <summary>
    ''' Header text split at line feeds, one trimmed entry per line. DecodeXML clears and refills
    ''' whatever list this field holds, including a list a caller assigned through HeaderLines.
    ''' </summary>
    Private m_arrHeaderLines As New ArrayList()
    ''' <summary>
    ''' Footer counterpart of m_arrHeaderLines, filled the same way from m_szFooter.
    ''' </summary>
    Private m_arrFooterLines As New ArrayList()

    ''' <summary>
    ''' Derived from m_szReceiptType by DecodeXML. It stays eNone until a recognised text arrives or
    ''' ReceiptType is set directly.
    ''' </summary>
    Private m_eReceiptType As eReceiptType
    Private m_eTransactionType As eTransactionType
    ''' <summary>
    ''' DecodeXML only ever sets this to True, for "MERCHANTSIGNATURE", so a later decode on the
    ''' same object does not clear it.
    ''' </summary>
    Private m_bSignatureRequired As Boolean

    Public m_bTrainingMode As Boolean
    Public m_szReceiptType As String
    ''' <summary>
    ''' Raw header text as received. The printable form is the split list in m_arrHeaderLines,
    ''' rebuilt from this field on each decode.
    ''' </summary>
    Public m_szHeader As String
    Public m_szPTID As String
    Public m_szTID As String
    Public m_szMID As String
    Public m_szMkTransactionID As String
    ''' <summary>
    ''' Single combined date-time string shared by TransactionDate, TransactionTime and SetDateTime.
    ''' Each of those setters overwrites the whole value, not just its own half.
    ''' </summary>
    Public m_szTxnDateTime As String
    Public m_szCardScheme As String
    Public m_szPAN As String
    Public m_szTxnType As String
    Public m_szCaptureMethod As String
    Public m_bCustomerPresent As Boolean
    Public m_beCommerce As Boolean
    Public m_bContAuth As Boolean
    Public m_bAccountOnFile As Boolean
    Public m_bPinEntered As Boolean
    Public m_szCreditDebitMessage As String
    Public m_szCurrencySymbol As String
    Public m_szCurrencyAbbreviation As String
    Public m_dAmount As Double
    Public m_dCashback As Double
    ''' <summary>
    ''' Read as given from the "Total" element; it is not computed from m_dAmount and m_dCashback.
    ''' </summary>
    Public m_dTotal As Double
    Public m_szCVM As String
    Public m_szKeepText1 As String
    Public m_szKeepText2 As String
    Public m_szEFTSN As String
    Public m_szAuthCode As String
    Public m_szReference As String
    Public m_szAID As String
    Public m_szAC As String
    Public m_szAppEff As String
    Public m_szAppSeq As String
    Public m_szAppExp As String
    Public m_szCardHolder As String
    Public m_szCardAVN As String
    Public m_szFooter As String
    Public m_bGratuityBoxRequired As Boolean
    Public m_bExtendedReceipt As Boolean
    Public m_bDisableCurrencySymbol As Boolean
    Public m_bAuthOnly As Boolean
    Public m_szCardSchemePrintText As String
    Public m_lPrintAttempts As Long
    Public m_bContactlessMSD As Boolean
    Public m_szTokenID As String
    Public m_szTokenRegistrationResult As String
    Public m_bTokenRegistrationOnly As Boolean
    Public m_szARC As String
    Public m_szExpiryDate As String
    Public m_bDuplicate As Boolean
    Public m_dGratuity As Double
    Public m_dOfflineSpendAmount As Double
    ' EMV
    Public m_szCryptoTxnType As String
    ''' <summary>
    ''' These EMV values are kept as the raw strings found in the XML; nothing in this class parses
    ''' or checks them.
    ''' </summary>
    Public m_szCID As String 'u9
    Public m_szCVMR As String 'u9
    Public m_szTSI As String 'u13
    Public m_szTVR As String 'u11
    Public m_szIACDef As String 'u3
    Public m_szIACDen As String 'u3
    Public m_szIACOnl As String 'u3
    Public m_szAIP As String 'u7x0
    Public m_szTACDen As String 'u3
    Public m_szTACDef As String 'u3
    Public m_szTACOnl As String 'u3
    Public m_szTDOL As String 'u512
    Public m_szDDOL As String 'u512
    Public m_szMCC As String 'u6x0
    Public m_szCAPK As String 'u4x0
    Public m_szIAD As String 'u64
    Public m_szATC As String 'u8x0
    Public m_szUN As String 'u8x0
    Public m_szTCtry As String ' Transaction Country Code
    Public m_szAmtO As String ' Other Amount

    Public m_szTransactionCurrencyCode As String

    ''' <summary>
    ''' Get/Set property for Transaction Date.
    ''' </summary>
    ''' <remarks>The get function formats the date part of the internal XML date time string.</remarks>
    Public Property TransactionDate() As String
        Get
            Dim szRet As String = String.Empty

            ' Nothing yields an empty string. Otherwise the stored text is decoded by
            ' cUtilities.DecodeXMLDate2, and only the date part is formatted, with "/" as the
            ' separator.
            If (m_szTxnDateTime IsNot Nothing) Then szRet = cUtilities.FormatDateString(cUtilities.DecodeXMLDate2(m_szTxnDateTime), False, "/")

            Return (szRet)
        End Get
        Set(ByVal value As String)
            ' Replaces the full combined string, so the value should carry both date and time in
            ' the form DecodeXMLDate2 reads.
            m_szTxnDateTime = value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set property for PAN.
    ''' </summary>
    Public Property PAN() As String
        Get
            Dim szRet As String

            ' Same null-to-empty pattern as the other string properties: callers get String.Empty,
            ' never Nothing, while the public field itself may still be Nothing.
            If (m_szPAN Is Nothing) Then szRet = String.Empty Else szRet = m_szPAN

            Return (szRet)
        End Get
        Set(ByVal value As String)
            m_szPAN = value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set property for Keep Receipt Text 1
    ''' </summary>
    Public Property KeepText1() As String
        Get
            If (m_szKeepText1 Is Nothing) Then Return String.Empty Else Return m_szKeepText1
        End Get
        Set(ByVal Value As String)
            m_szKeepText1 = Value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set property for Keep Receipt Text 2
    ''' </summary>
    Public Property KeepText2() As String
        Get
            If (m_szKeepText2 Is Nothing) Then Return String.Empty Else Return m_szKeepText2
        End Get
        Set(ByVal Value As String)
            m_szKeepText2 = Value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set property for PTID.
    ''' </summary>
    Public Property PTID() As String
        Get
            Dim szRet As String

            If (m_szPTID Is Nothing) Then szRet = String.Empty Else szRet = m_szPTID

            Return (szRet)
        End Get
        Set(ByVal value As String)
            m_szPTID = value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set property for TID.
    ''' </summary>
    Public Property TID() As String
        Get
            Dim szRet As String

            If (m_szTID Is Nothing) Then szRet = String.Empty Else szRet = m_szTID

            Return (szRet)
        End Get
        Set(ByVal value As String)
            m_szTID = value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set property for MID.
    ''' </summary>
    Public Property MID() As String
        Get
            Dim szRet As String

            If (m_szMID Is Nothing) Then szRet = String.Empty Else szRet = m_szMID

            Return (szRet)
        End Get
        Set(ByVal value As String)
            m_szMID = value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set property for CVM.
    ''' </summary>
    Public Property CVM() As String
        Get
            Dim szRet As String

            If (m_szCVM Is Nothing) Then szRet = String.Empty Else szRet = m_szCVM

            Return (szRet)
        End Get
        Set(ByVal value As String)
            m_szCVM = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the single string date time from the two seperate strings.
    ''' This is used when the EFT protocol transmits the date and time seperately
    ''' </summary>
    ''' <param name="szDate">The date part</param>
    ''' <param name="szTime">The time part</param>
    Public Sub SetDateTime(ByVal szDate As String, ByVal szTime As String)
        ' Replace the '.' delimiters in the input date with hyphens to generate the XML format
        szDate = szDate.Replace(".", "-")
        ' Concatenate the two single value into a single string for internal handling
        m_szTxnDateTime = szDate & "T" & szTime
    End Sub

    ''' <summary>
    ''' Get/Set property for CardScheme.
    ''' </summary>
    Public Property CardScheme() As String
        Get
            Dim szRet As String

            If (m_szCardScheme Is Nothing) Then szRet = String.Empty Else szRet = m_szCardScheme

            Return (szRet)
        End Get
        Set(ByVal value As String)
            m_szCardScheme = value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set property for TokenID
    ''' </summary>
    Public Property TokenID() As String
        Get
            Dim szRet As String

            If (m_szTokenID Is Nothing) Then szRet = String.Empty Else szRet = m_szTokenID

            Return (szRet)
        End Get
        Set(ByVal value As String)
            m_szTokenID = value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set property for authentication code code.
    ''' </summary>
    Public Property AuthCode() As String
        Get
            Dim szRet As String

            If (m_szAuthCode Is Nothing) Then szRet = String.Empty Else szRet = m_szAuthCode

            Return (szRet)
        End Get
        Set(ByVal value As String)
            m_szAuthCode = value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set property for App Applicaion Sequence Number.
    ''' </summary>
    Public Property AppSeq() As String
        Get
            Dim szRet As String

            If (m_szAppSeq Is Nothing) Then szRet = String.Empty Else szRet = m_szAppSeq

            Return (szRet)
        End Get
        Set(ByVal value As String)
            m_szAppSeq = value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set property for Reference.
    ''' </summary>
    Public Property Reference() As String
        Get
            Dim szRet As String

            If (m_szReference Is Nothing) Then szRet = String.Empty Else szRet = m_szReference

            Return (szRet)
        End Get
        Set(ByVal value As String)
            m_szReference = value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set property for CurrencyAbbreviation.
    ''' </summary>
    Public Property CurrencyAbbreviation() As String
        Get
            Dim szRet As String

            If (m_szCurrencyAbbreviation Is Nothing) Then szRet = String.Empty Else szRet = m_szCurrencyAbbreviation

            Return (szRet)
        End Get
        Set(ByVal value As String)
            m_szCurrencyAbbreviation = value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set property for Token registration result
    ''' </summary>
    Public Property TokenRegistrationResult() As String
        Get
            Dim szRet As String

            If (m_szTokenRegistrationResult Is Nothing) Then szRet = String.Empty Else szRet = m_szTokenRegistrationResult

            Return (szRet)
        End Get
        Set(ByVal value As String)
            m_szTokenRegistrationResult = value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set property for CreditDebitMessage.
    ''' </summary>
    Public Property CreditDebitMessage() As String
        Get
            Dim szRet As String

            If (m_szCreditDebitMessage Is Nothing) Then szRet = String.Empty Else szRet = m_szCreditDebitMessage

            Return (szRet)
        End Get
        Set(ByVal value As String)
            m_szCreditDebitMessage = value
        End Set
    End Property

    ''' <summary>
    ''' Get/set the method used to capture card data
    ''' </summary>
    Public Property CaptureMethod() As String
        Get
            Dim szRet As String

            If (m_szCaptureMethod Is Nothing) Then szRet = String.Empty Else szRet = m_szCaptureMethod

            Return (szRet)
        End Get
        Set(ByVal value As String)
            m_szCaptureMethod = value
        End Set
    End Property

    ''' <summary>
    ''' Get/set the transaction type
    ''' </summary>
    Public Property TxnType() As String
        Get
            Dim szRet As String

            If (m_szTxnType Is Nothing) Then szRet = String.Empty Else szRet = m_szTxnType

            Return (szRet)
        End Get
        Set(ByVal value As String)
            m_szTxnType = value
        End Set
    End Property

    ''' <summary>
    ''' Get/set the Application identification code
    ''' </summary>
    Public Property AID() As String
        Get
            Dim szRet As String

            If (m_szAID Is Nothing) Then szRet = String.Empty Else szRet = m_szAID

            Return (szRet)
        End Get
        Set(ByVal value As String)
            m_szAID = value
        End Set
    End Property

    ''' <summary>
    ''' Get/set the EFTSN
    ''' </summary>
    Public Property EFTSN() As String
        Get
            Dim szRet As String

            If (m_szEFTSN Is Nothing) Then szRet = String.Empty Else szRet = m_szEFTSN

            Return (szRet)
        End Get
        Set(ByVal value As String)
            m_szEFTSN = value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set property for Transaction Time.
    ''' </summary>
    ''' <remarks>The get function formats the time part of the internal XML date time string.</remarks>
    Public Property TransactionTime() As String
        Get
            Dim szRet As String = String.Empty

            ' Uses the same decoded value as TransactionDate but formats the time part; the True
            ' argument is passed through to cUtilities.FormatTimeString.
            If (m_szTxnDateTime IsNot Nothing) Then szRet = cUtilities.FormatTimeString(cUtilities.DecodeXMLDate2(m_szTxnDateTime), True)

            Return (szRet)
        End Get
        Set(ByVal value As String)
            ' Shares m_szTxnDateTime with TransactionDate, so setting the time also replaces the
            ' date.
            m_szTxnDateTime = value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set the expiry date
    ''' </summary>
    ''' <remarks>Inserts a slash after the first two characters of the expiry date as received</remarks>
    Public Property ExpiryDate() As String
        Get
            ' Nothing gives an empty string, and a value under four characters is returned
            ' unchanged. Four or more characters get a "/" after the second one, e.g. "1234"
            ' becomes "12/34" and "12345" becomes "12/345".
            Dim szConvertedExp As String = String.Empty

            If (m_szExpiryDate IsNot Nothing) Then
                If (m_szExpiryDate.Length >= 4) Then
                    For i As Integer = 0 To m_szExpiryDate.Length - 1
                        szConvertedExp &= m_szExpiryDate(i)
                        ' Index 1 is the second character, so the slash lands after the first two
                        ' characters whatever the total length.
                        If (i = 1) Then
                            szConvertedExp &= "/"
                        End If
                    Next
                Else
                    ' Short values such as "123" are passed back as received, with no slash.
                    Return m_szExpiryDate
                End If
            End If

            Return szConvertedExp
        End Get
        Set(ByVal value As String)
            m_szExpiryDate = value
        End Set
    End Property


    ''' <summary>
    ''' Get/set the application effective date
    ''' </summary>
    ''' <remarks>Inserts a slash after the first two characters of the app effective date as received</remarks>
    Public Property AppEff() As String
        Get
            ' Same rule as ExpiryDate: Nothing gives empty, fewer than four characters pass
            ' through, and otherwise a "/" follows the second character.
            Dim szConvertedAppEff As String = String.Empty

            If (m_szAppEff IsNot Nothing) Then
                If (m_szAppEff.Length >= 4) Then
                    For i As Integer = 0 To m_szAppEff.Length - 1
                        szConvertedAppEff &= m_szAppEff(i)
                        If (i = 1) Then
                            szConvertedAppEff &= "/"
                        End If
                    Next
                Else
                    Return m_szAppEff
                End If
            End If

            Return szConvertedAppEff
        End Get
        Set(ByVal value As String)
            m_szAppEff = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the live list, not a copy. A caller's changes show up in this receipt, and DecodeXML
    ''' will clear any list assigned here.
    ''' </summary>
    Public Property HeaderLines() As ArrayList
        Get
            Return (m_arrHeaderLines)
        End Get
        Set(ByVal value As ArrayList)
            m_arrHeaderLines = value
        End Set
    End Property

    ''' <summary>
    ''' Same sharing as HeaderLines, for the footer lines.
    ''' </summary>
    Public Property FooterLines() As ArrayList
        Get
            Return (m_arrFooterLines)
        End Get
        Set(ByVal value As ArrayList)
            m_arrFooterLines = value
        End Set
    End Property

    ''' <summary>
    ''' Maps the enum to the printed label, so eCustomer reads "Cardholder". For eNone it falls back
    ''' to the raw XML text, or to an empty string when that is Nothing.
    ''' </summary>
    Public ReadOnly Property ReceiptTypeText() As String
        Get
            Dim szRet As String

            Select Case (ReceiptType)
                Case eReceiptType.eMerchant
                    szRet = "Merchant"
                Case eReceiptType.eCustomer
                    szRet = "Cardholder"
                ' Reached when no recognised text set the enum, so the unmapped receipt text
                ' itself is shown.
                Case Else
                    If (m_szReceiptType IsNot Nothing) Then szRet = m_szReceiptType Else szRet = String.Empty
            End Select

            Return (szRet)
        End Get
    End Property

    Public ReadOnly Property CopyText() As String
        Get
            Dim szRet As String

            ' e.g. eMerchant gives "*** MERCHANT COPY ***". An empty type text gives an empty
            ' banner rather than "***  COPY ***".
            If (Me.ReceiptTypeText.Length > 0) Then szRet = "*** " & Me.ReceiptTypeText.ToUpper & " COPY ***" Else szRet = String.Empty

            Return (szRet)
        End Get
    End Property

    ''' <summary>
    ''' eNone is the value m_eReceiptType holds before any mapping.
    ''' </summary>
    Public Enum eReceiptType
        eNone
        eMerchant
        eCustomer
    End Enum

    ''' <summary>
    ''' Several transaction texts collapse onto eSale in DecodeXML. eNone remains when the text is
    ''' missing or unlisted.
    ''' </summary>
    Public Enum eTransactionType
        eNone
        eSale
        eRefund
    End Enum

    ''' <summary>
    ''' Setting this directly bypasses the text mapping in DecodeXML; ReceiptTypeText and CopyText
    ''' follow whatever enum is stored.
    ''' </summary>
    Public Property ReceiptType() As eReceiptType
        Get
            Return (m_eReceiptType)
        End Get
        Set(ByVal value As eReceiptType)
            m_eReceiptType = value
        End Set
    End Property

    Public Property SignatureRequired() As Boolean
        Get
            Return (m_bSignatureRequired)
        End Get
        Set(ByVal value As Boolean)
            m_bSignatureRequired = value
        End Set
    End Property

    Public Property TransactionType() As eTransactionType
        Get
            Return (m_eTransactionType)
        End Get
        Set(ByVal value As eTransactionType)
            m_eTransactionType = value
        End Set
    End Property

    ''' <summary>
    ''' Parses szXML and, for each "VoucherDetails" element, overwrites every field from that
    ''' element's children, so with several such elements the last one wins. Fields are assigned
    ''' from the cUtilities helpers whether or not a given child is present, so an absent element
    ''' replaces the earlier value with whatever the helper returns. Errors are written through cLog
    ''' using the given log type and application path.
    ''' </summary>
    Public Sub DecodeXML(ByVal szXML As String, ByVal eLogFile As cLog.eLogType, ByVal szAppPath As String)
        Dim xmlDoc As New XmlDocument
        Dim nodeList As XmlNodeList

        Try
            ' On a load failure the error and the raw XML are logged and the method does not stop;
            ' it goes on to search whatever the document holds.
            xmlDoc.LoadXml(szXML)
        Catch ex As Exception
            cLog.Log(szAppPath, eLogFile, "XML LOAD Error: " & ex.Message)
            cLog.Log(szAppPath, eLogFile, "XML: " & szXML)
        End Try

        ' Searches the whole document by tag name, so a VoucherDetails element at any depth is
        ' found.
        nodeList = xmlDoc.GetElementsByTagName("VoucherDetails")
        If (nodeList IsNot Nothing) Then

            For Each node As XmlNode In nodeList

                ' Each value is looked up by element name among the direct children of the current
                ' VoucherDetails element.
                m_bTrainingMode = cUtilities.GetXMLValue_Bool(node.ChildNodes, "TrainingMode")
                m_szReceiptType = cUtilities.GetXMLValue(node.ChildNodes, "ReceiptType")
                m_szHeader = cUtilities.GetXMLValue(node.ChildNodes, "Header")
                m_szPTID = cUtilities.GetXMLValue(node.ChildNodes, "PTID")
                m_szTID = cUtilities.GetXMLValue(node.ChildNodes, "TID")
                m_szMID = cUtilities.GetXMLValue(node.ChildNodes, "MID")
                m_szMkTransactionID = cUtilities.GetXMLValue(node.ChildNodes, "MkTransactionID")
                m_szTxnDateTime = cUtilities.GetXMLValue(node.ChildNodes, "TxnDateTime")
                m_szCardScheme = cUtilities.GetXMLValue(node.ChildNodes, "CardScheme")
                m_szPAN = cUtilities.GetXMLValue(node.ChildNodes, "PAN")
                m_szTxnType = cUtilities.GetXMLValue(node.ChildNodes, "TxnType")
                m_szCaptureMethod = cUtilities.GetXMLValue(node.ChildNodes, "CaptureMethod")
                m_bCustomerPresent = cUtilities.GetXMLValue_Bool(node.ChildNodes, "CustomerPresent")
                m_beCommerce = cUtilities.GetXMLValue_Bool(node.ChildNodes, "ECommerce")
                m_bContAuth = cUtilities.GetXMLValue_Bool(node.ChildNodes, "ContAuth")
                m_bAccountOnFile = cUtilities.GetXMLValue_Bool(node.ChildNodes, "AccountOnFile")
                m_bPinEntered = cUtilities.GetXMLValue_Bool(node.ChildNodes, "PinEntered")
                m_szCreditDebitMessage = cUtilities.GetXMLValue(node.ChildNodes, "CreditDebitMessage")
                m_szCurrencySymbol = cUtilities.GetXMLValue(node.ChildNodes, "CurrencySymbol")
                m_szCurrencyAbbreviation = cUtilities.GetXMLValue(node.ChildNodes, "CurrencyAbbreviation")
                m_dAmount = cUtilities.GetXMLValue_Double(node.ChildNodes, "Amount")
                m_dCashback = cUtilities.GetXMLValue_Double(node.ChildNodes, "Cashback")
                m_dTotal = cUtilities.GetXMLValue_Double(node.ChildNodes, "Total")
                m_szCVM = cUtilities.GetXMLValue(node.ChildNodes, "CVM")
                m_szKeepText1 = cUtilities.GetXMLValue(node.ChildNodes, "KeepText1")
                m_szKeepText2 = cUtilities.GetXMLValue(node.ChildNodes, "KeepText2")
                m_szEFTSN = cUtilities.GetXMLValue(node.ChildNodes, "EFTSN")
                m_szAuthCode = cUtilities.GetXMLValue(node.ChildNodes, "AuthCode")
                m_szReference = cUtilities.GetXMLValue(node.ChildNodes, "Reference")
                m_szAID = cUtilities.GetXMLValue(node.ChildNodes, "AID")
                m_szAC = cUtilities.GetXMLValue(node.ChildNodes, "AC")
                m_szAppEff = cUtilities.GetXMLValue(node.ChildNodes, "AppEff")
                m_szAppSeq = cUtilities.GetXMLValue(node.ChildNodes, "AppSeq")
                m_szAppExp = cUtilities.GetXMLValue(node.ChildNodes, "AppExp")
                m_szCardHolder = cUtilities.GetXMLValue(node.ChildNodes, "CardHolder")
                m_szCardAVN = cUtilities.GetXMLValue(node.ChildNodes, "CardAVN")
                m_szFooter = cUtilities.GetXMLValue(node.ChildNodes, "Footer")
                m_bGratuityBoxRequired = cUtilities.GetXMLValue_Bool(node.ChildNodes, "GratuityBoxRequired")
                m_bExtendedReceipt = cUtilities.GetXMLValue_Bool(node.ChildNodes, "ExtendedReceipt")
                m_bDisableCurrencySymbol = cUtilities.GetXMLValue_Bool(node.ChildNodes, "DisableCurrencySymbol")
                m_bAuthOnly = cUtilities.GetXMLValue_Bool(node.ChildNodes, "AuthOnly")
                m_szCardSchemePrintText = cUtilities.GetXMLValue(node.ChildNodes, "CardSchemePrintText")
                ' Read with the Long helper; nothing in this class changes the count afterwards.
                m_lPrintAttempts = cUtilities.GetXMLValue_Long(node.ChildNodes, "PrintAttempts")
                m_bContactlessMSD = cUtilities.GetXMLValue_Bool(node.ChildNodes, "ContactlessMSD")
                m_szTokenID = cUtilities.GetXMLValue(node.ChildNodes, "TokenID")
                m_szTokenRegistrationResult = cUtilities.GetXMLValue(node.ChildNodes, "TokenRegistrationResult")
                m_bTokenRegistrationOnly = cUtilities.GetXMLValue_Bool(node.ChildNodes, "TokenRegistrationOnly")
                m_szARC = cUtilities.GetXMLValue(node.ChildNodes, "ARC")
                m_szExpiryDate = cUtilities.GetXMLValue(node.ChildNodes, "ExpiryDate")
                m_bDuplicate = cUtilities.GetXMLValue_Bool(node.ChildNodes, "Duplicate")
                m_dGratuity = cUtilities.GetXMLValue_Double(node.ChildNodes, "Gratuity")
                m_dOfflineSpendAmount = cUtilities.GetXMLValue_Double(node.ChildNodes, "OfflineSpendAmount")
                ' EMV
                m_szCryptoTxnType = cUtilities.GetXMLValue(node.ChildNodes, "CryptoTxnType")
                m_szCID = cUtilities.GetXMLValue(node.ChildNodes, "CID")
                m_szCVMR = cUtilities.GetXMLValue(node.ChildNodes, "CVMR")
                m_szTSI = cUtilities.GetXMLValue(node.ChildNodes, "TSI")
                m_szTVR = cUtilities.GetXMLValue(node.ChildNodes, "TVR")
                m_szIACDef = cUtilities.GetXMLValue(node.ChildNodes, "IACDef")
                m_szIACDen = cUtilities.GetXMLValue(node.ChildNodes, "IACDen")
                m_szIACOnl = cUtilities.GetXMLValue(node.ChildNodes, "IACOnl")
                m_szAIP = cUtilities.GetXMLValue(node.ChildNodes, "AIP")
                m_szTACDen = cUtilities.GetXMLValue(node.ChildNodes, "TACDen")
                m_szTACDef = cUtilities.GetXMLValue(node.ChildNodes, "TACDef")
                m_szTACOnl = cUtilities.GetXMLValue(node.ChildNodes, "TACOnl")
                m_szTDOL = cUtilities.GetXMLValue(node.ChildNodes, "TDOL")
                m_szDDOL = cUtilities.GetXMLValue(node.ChildNodes, "DDOL")
                m_szMCC = cUtilities.GetXMLValue(node.ChildNodes, "MCC")
                m_szCAPK = cUtilities.GetXMLValue(node.ChildNodes, "CAPK")
                m_szIAD = cUtilities.GetXMLValue(node.ChildNodes, "IAD")
                m_szATC = cUtilities.GetXMLValue(node.ChildNodes, "ATC")
                m_szUN = cUtilities.GetXMLValue(node.ChildNodes, "UN")
                m_szTCtry = cUtilities.GetXMLValue(node.ChildNodes, "TCtry")
                m_szAmtO = cUtilities.GetXMLValue(node.ChildNodes, "AmtO")
                m_szTransactionCurrencyCode = cUtilities.GetXMLValue(node.ChildNodes, "TransactionCurrencyCode")

                'Parse LineFeed Delimieted Header
                m_arrHeaderLines.Clear()
                ' The list was cleared just above, so a Nothing header leaves it empty rather than
                ' keeping lines from an earlier decode.
                If (m_szHeader IsNot Nothing) Then
                    'Parse LineFeed Delimieted Header
                    Dim arr() As String = m_szHeader.Split(vbLf)
                    If (arr IsNot Nothing) Then
                        For Each szLine As String In arr
                            ' Only line feeds split the text and empty pieces are kept, so "A",
                            ' LF, LF, "B" gives three entries, and a trailing line feed adds a
                            ' final empty entry.
                            m_arrHeaderLines.Add(Trim(szLine))
                        Next
                    End If
                End If

                'Parse LineFeed Delimieted Footer
                m_arrFooterLines.Clear()
                ' Same parsing as the header; a Nothing footer leaves the just-cleared list empty.
                If (m_szFooter IsNot Nothing) Then
                    'Parse LineFeed Delimieted Footer
                    Dim arr() As String = m_szFooter.Split(vbLf)
                    If (arr IsNot Nothing) Then
                        For Each szLine As String In arr
                            m_arrFooterLines.Add(Trim(szLine))
                        Next
                    End If
                End If

                ' Map the Text string to an enumeration
                If (m_szReceiptType IsNot Nothing) Then
                    ' ToUpper makes the match case-insensitive. Any other text leaves
                    ' m_eReceiptType as it was, and if that is eNone, ReceiptTypeText shows the
                    ' raw text.
                    Select Case (m_szReceiptType.ToUpper)
                        Case "MERCHANT"
                            m_eReceiptType = eReceiptType.eMerchant
                        Case "CUSTOMER"
                            m_eReceiptType = eReceiptType.eCustomer
                        Case "MERCHANTSIGNATURE"
                            ' Actually a merchant receipt that requires a signature.
                            m_eReceiptType = eReceiptType.eMerchant
                            ' The only place the class sets the signature flag; the enum still
                            ' records a plain merchant receipt.
                            m_bSignatureRequired = True
                        ' Declined and account-verification receipts get only the merchant or
                        ' customer enum, so the declined state is not kept in the enum.
                        Case "MERCHANTDECLINED"
                            m_eReceiptType = eReceiptType.eMerchant
                        Case "CUSTOMERDECLINED"
                            m_eReceiptType = eReceiptType.eCustomer
                        Case "MERCHANTACCOUNTVERIFICATION"
                            m_eReceiptType = eReceiptType.eMerchant
                    End Select
                End If

                ' Set the transaction type enumeration.
                If (m_szTxnType IsNot Nothing) Then
                    ' Every listed text except "REFUND" maps to eSale, e.g. "PWCB" and "SALE AUTH
                    ' ONLY". Unlisted text leaves m_eTransactionType as it was.
                    Select Case (m_szTxnType.ToUpper)
                        Case "SALE"
                            m_eTransactionType = eTransactionType.eSale
                        Case "REFUND"
                            m_eTransactionType = eTransactionType.eRefund
                        Case "PWCB"
                            m_eTransactionType = eTransactionType.eSale
                        Case "SALE AUTH ONLY"
                            m_eTransactionType = eTransactionType.eSale
                        Case "ACCOUNT VERIFICATION"
                            m_eTransactionType = eTransactionType.eSale
                        Case "SALE PIN & SIGNATURE"
                            m_eTransactionType = eTransactionType.eSale
                    End Select
                End If

            Next

        End If
    End Sub

End Class
