''' <summary>
''' Writes timestamped diagnostic lines to one text file per log category and per day under the
''' application's LogFiles folder, and can also send each message as a UDP datagram to a configured
''' IP address. Log is the entry point: it filters out empty input and the eNONE type, takes
''' m_objLock, and calls LogFileItem, which finds the category's file-name suffix through
''' GetLogFileEntry and appends the line. The category table m_arrLogFiles is shared by all callers
''' and filled lazily by InitLogFiles on first use, so callers need not initialise it first.
''' ClearOldLogFiles reuses the same table to build wildcard patterns for cleanup. The UDP copy is
''' sent by cLogToIP after the file lock has been released.
''' </summary>
Public Class cLog

#Region " Enumerations "

  ''' <summary>
  ''' Stored as Byte, so every value must stay at or below 255. Values count up from 0 except where
  ''' set explicitly; with the two explicit values below, the last member, eHeartBeat, works out to
  ''' 159.
  ''' </summary>
  Enum eLogType As Byte
    eNONE = 0
    eClockOnClockOffLog
    eEposErrors
    eRoomSending
    eWebVoucherAPI
    eIngenicoLog
    eCommideaLog
    eWIFILog
    eCashDrawer
    eLiveStore
    eBioMetric
    eTimeServer
    eWebOrders
    eReservationInterface
    ePostSalesDataLog1
    ePostSalesDataLog2
    ePrinterErrors
    eWebVouchers
    eIRC
    eTmxPort
    eRawInput
    eHIDDevice
    eXMLSender
    ePosLinkKV2
    eCompleteTransaction
    eZapper
    ePrintLog
    eSaveReceipt
    eProcessItemsThread
    eProcessJnlItemsThread
    eDisplayPromptAdjustments
    eBillManager
    ePosServer
    eRecordSet
    ''' <summary>
    ''' The explicit value leaves 34 unused, because eRecordSet is 33. The members that follow count
    ''' on from 35, so eNetworkReboot is 36.
    ''' </summary>
    eWebServices = 35
    eNetworkReboot
    eSetEnabledDisabledPLU
    eMyCheck
    eUSBLog
    eSerialLog
    eHighLevelSoftware
    eUDPReply
    eEngineStart
    ePSConnectLog
    eEposTab
    eWorldPayLog
    eWIFINew
    ''' <summary>
    ''' The explicit value skips 48, because eWIFINew is 47. Members after this count on from 49, so
    ''' adding a member in the middle renumbers every later one.
    ''' </summary>
    eTCPClient = 49
    eStoreTrack
    eStoreTableOrTab
    eProcessLoyaltyMedia
    ePrintBillReceipt
    ePrintVouchers
    ePrintTickets
    eGetCompItem
    eProximityReader
    eSendTransactionsLog
    eSendSalesFilesLog
    eSendJournalFilesLog
    eEOD
    eSendWebOrderStatus
    eYOYO
    eLicenceInfo
    eEditTermConfig
    ePepper
    eVerifoneMSR
    eSplitBillByItem
    eSplitBillClerk
    eRemoveServiceCharge
    eRenvaDexUpdates
    eWriteSales
    eTCPPrint
    ePaidInPaidOut
    eHDDPatch
    eOPOS
    eBarCodes
    eKeyboardInput
    eHTTPSProtocols
    eComoLoyalty
    eMagCardRules
    eWelcomeSystemsPMS
    eFidelio
    eWelcome
    eEagleEye
    e5Loyalty
    eRunProgram
    eTimedEvents
    eFishbowl
    eRCloud
    eWaitingList
    eSMS
    ePaymentSense
    eAcrelic
    ePLUStock
    eRenvaDexConnection
    ei700
    eSaveWastage
    eExitApp
    eStellTronic
    eTrackNULL
    eToggleRequests
    eLogonLogoff
    eFunctions
    eMicros
    eHuggg
    eAllocateClerkSettings
    eMews
    eQuinyx
    eSplitBillBySeat
    eEserviceEFT
    eEndOfSession
    eGenericKiosk
    eNewFileImportService
    eiCoupon
    ePollWeborders
    eWaitBytes
    eDialogWait
    eSoda
    eGetTrack
    eWebSocketConnection
    eVerifonePAT
    eOpenTrack
    eSCardWrapper
    eLoke
    eClearAllSales
    ePAX
    eAtreemo
    eSendTrackMsg
    ePagerComms
    eAccessMenuManager
    eAdyen
    eCleanUpTrackMaster
    eTescoAPI
    ePlaytechNeon
    eViva
    eGlobalPayPAC
    eThankQ
    eGamma
    eRenvaDexAPI
    eGuestPay
    eBackup
    ePaymentSensePat
    eDojoApi
    eOldFileImportService
    eDrinksExchange
    eRetailForce
    eGuestVoucher
    eKitchenBrains
    eOrderGenie
    eVerifonePsdk
    eVerifonePsdkPat
    eInStoreOrders
    eStockCountApi
    eWorldPayHospitality
    eSagePayPAC
    eSagem
    eService
    eHeartBeat
  End Enum

#End Region

  ''' <summary>
  ''' An empty string turns UDP forwarding off; Log checks it on every call. Any other value must
  ''' parse as an IP address, or DataTransmit sends nothing.
  ''' </summary>
  Private Shared m_szLogToIP As String = String.Empty
  ''' <summary>
  ''' Keys are boxed eLogType values and values are cLogFileType entries. ContainsKey with the same
  ''' enum type finds them by value equality.
  ''' </summary>
  Private Shared m_arrLogFiles As New Hashtable

  ''' <summary>
  ''' Guards both the one-time fill of m_arrLogFiles and every file write. Log already holds it when
  ''' InitLogFiles locks it again, which works because SyncLock is re-entrant on the same thread.
  ''' </summary>
  Private Shared ReadOnly m_objLock As New Object()
  ''' <summary>
  ''' Kept separate from m_objLock so a slow network send never holds up file writes.
  ''' </summary>
  Private Shared ReadOnly m_objIPLock As New Object()

  ''' <summary>
  ''' Neither the read nor the write is locked; a new value takes effect on the next Log call.
  ''' </summary>
  Public Shared Property LogToIP() As String
    Get
      Return m_szLogToIP
    End Get
    Set(ByVal value As String)
      m_szLogToIP = value
    End Set
  End Property

  ' Purpose : Clear any Log files that are older than todays date.
  Public Shared Sub ClearOldLogFiles(ByVal szAppPath As String)
    Dim itmEnumerator As IDictionaryEnumerator
    Dim dictEntry As DictionaryEntry
    Dim eposlogtype As cLogFileType
    Dim szOldLogFileWildCardName As String

    ' First initialise the list of log files.
    InitLogFiles()

    ' Open an enumerator for the Log files.
    itmEnumerator = m_arrLogFiles.GetEnumerator()
    ' For each registered type the pattern is "*" plus the suffix plus ".Log", which matches the
    ' date-prefixed names LogFileItem creates, for example yyyyMMddEposErrors.Log. As a suffix
    ' pattern, "*FileImportService.Log" also matches the NewFileImportService files. Which matches
    ' are removed, and what 40 means, is decided inside cUtilities.DeleteFilesFromFolder.
    While itmEnumerator.MoveNext
      dictEntry = itmEnumerator.Current
      eposlogtype = CType(dictEntry.Value, cLogFileType)

      ' Get the FileWildCard that includes the date.
      szOldLogFileWildCardName = "*" & eposlogtype.FileName & ".Log"

      ' Now check for old Log files of this type.
      cUtilities.DeleteFilesFromFolder(szAppPath & "LogFiles\", szOldLogFileWildCardName, 40)

    End While

  End Sub

#Region " Log a message to a log file. "

  ' Purpose : Converts a String to a Array of Bytes.
  Private Shared Function ConvertStringToByteArray(ByVal stringToConvert As String) As Byte()
    ' ASCIIEncoding replaces each non-ASCII character with "?", so the UDP copy can differ from
    ' the file line, which is written with Encoding.Default.
    Return (New System.Text.ASCIIEncoding).GetBytes(stringToConvert)
  End Function

  ' Purpose : Get the name of the Log file of the specified type.
  Private Shared Function GetLogFileName(ByVal eLogFile As eLogType) As String

    ' Returns String.Empty for a type that is not in the table, such as eNONE, and also when the
    ' entry's name is Nothing, because FileName maps Nothing to empty.
    Dim eposlogtype As cLogFileType = Nothing
    InitLogFiles()

    If m_arrLogFiles.ContainsKey(eLogFile) Then
      eposlogtype = CType(m_arrLogFiles(eLogFile), cLogFileType)
    End If
    If Not eposlogtype Is Nothing Then
      GetLogFileName = eposlogtype.FileName
    Else
      GetLogFileName = String.Empty
    End If

  End Function

  ' Purpose : Get the Log file object.
  Private Shared Function GetLogFileEntry(ByVal eLogFile As eLogType) As cLogFileType

    ' Returns Nothing for an unregistered type; LogFileItem then writes nothing for that message.
    Dim eposlogtype As cLogFileType = Nothing
    InitLogFiles()

    If m_arrLogFiles.ContainsKey(eLogFile) Then
      eposlogtype = CType(m_arrLogFiles(eLogFile), cLogFileType)
    End If
    Return eposlogtype

  End Function

  ''' <summary>
  ''' Opens the dated file in append mode, writes a start header when needed, writes one
  ''' pipe-separated line (date|time|thread|message), and closes the file again. Callers must hold
  ''' m_objLock, as Log does, because FirstLogEntry is shared state.
  ''' </summary>
  Private Shared Sub LogFileItem(ByVal szAppPath As String, ByVal dtDate As Date, ByVal szMessage As String, ByVal eLogFile As eLogType)
    ' Purpose : log a message in the log file.
    Dim streamLogfile As IO.StreamWriter = Nothing
    Dim szFileName As String = String.Empty
    Dim szDescr As String = String.Empty
    Dim nThreadID As Integer = 0
    Dim eposlogtype As cLogFileType = Nothing

    nThreadID = Threading.Thread.CurrentThread.ManagedThreadId
    eposlogtype = GetLogFileEntry(eLogFile)

    If eposlogtype IsNot Nothing Then
      ' Month and day are padded to two digits, so month 3, day 7 of year yyyy gives yyyy0307
      ' followed by the suffix, for example yyyy0307EposErrors.Log. A new file therefore starts
      ' each day.
      szFileName = CStr(dtDate.Year) & dtDate.Month.ToString.PadLeft(2, "0"c) & dtDate.Day.ToString.PadLeft(2, "0"c) & eposlogtype.FileName & ".Log"

      Try
        ' Any failure here, such as a missing LogFiles folder or a locked file, leaves the writer
        ' Nothing, and the message is dropped without an error. szAppPath must end with a path
        ' separator, because it is joined directly to "LogFiles\".
        streamLogfile = New IO.StreamWriter(szAppPath & "LogFiles\" & szFileName, True, System.Text.Encoding.Default)
      Catch ex As Exception
        streamLogfile = Nothing
      End Try

      If streamLogfile IsNot Nothing Then
        Dim bIsNewFile As Boolean = False

        ' A zero-length stream means the file for this date is new or empty, so the header is
        ' forced even if this type already wrote one earlier in the same run.
        If streamLogfile.BaseStream IsNot Nothing AndAlso streamLogfile.BaseStream.Length = 0 Then
          bIsNewFile = True
          eposlogtype.FirstLogEntry = True
        End If

        ' First check if this is the first entry to this Log File. If so write a start line with the date.
        If eposlogtype.FirstLogEntry = True Then
          ' A header added to an existing file, the first write of a new process run, is preceded
          ' by a blank line to separate it from the previous run's lines.
          If Not bIsNewFile Then
            'Empty line.
            Try
              streamLogfile.WriteLine("")
            Catch ex As Exception
            End Try
          End If

          szDescr = String.Empty
          szDescr &= dtDate.ToShortDateString & "|"
          ' Hours, minutes and seconds are padded to two digits and milliseconds to four, so 7 ms
          ' shows as "0007". The date part follows the current culture's short date format.
          szDescr &= dtDate.Hour.ToString.PadLeft(2, "0"c) & ":" & dtDate.Minute.ToString.PadLeft(2, "0"c) & ":" & dtDate.Second.ToString.PadLeft(2, "0"c) & "." & dtDate.Millisecond.ToString.PadLeft(4, "0"c) & "|"
          ' The managed thread ID is padded to ten digits, so thread 12 shows as 0000000012. This
          ' keeps columns aligned when lines from several threads mix.
          szDescr &= nThreadID.ToString.PadLeft(10, "0"c) & "|"
          szDescr &= "** LOG FILE START **"

          Try
            streamLogfile.WriteLine(szDescr)
          Catch ex As Exception
          End Try

          ' Cleared so that later writes in this run skip the header. The length check above
          ' re-arms it when the next day's file is created.
          eposlogtype.FirstLogEntry = False

        End If

        ' Now write the message.

        szDescr = String.Empty
        szDescr &= dtDate.ToShortDateString & "|"
        szDescr &= dtDate.Hour.ToString.PadLeft(2, "0"c) & ":" & dtDate.Minute.ToString.PadLeft(2, "0"c) & ":" & dtDate.Second.ToString.PadLeft(2, "0"c) & "." & dtDate.Millisecond.ToString.PadLeft(4, "0"c) & "|"
        szDescr &= nThreadID.ToString.PadLeft(10, "0"c) & "|"
        szDescr &= szMessage

        Try
          streamLogfile.WriteLine(szDescr)
        Catch ex As Exception
        End Try

        ' The file is closed after every message, so no handle is held between calls and other
        ' programs can read or remove the file. The cost is reopening it each time.
        If streamLogfile IsNot Nothing Then

          Try
            streamLogfile.Close()
          Catch ex As Exception
          End Try

          Try
            streamLogfile.Dispose()
          Catch ex As Exception
          End Try

          streamLogfile = Nothing

        End If

      End If

    End If

  End Sub

  ''' <summary>
  ''' Replaces each LF with "&lt;cr&gt;" so a message stays on one log line. CR characters are kept,
  ''' so "a" CR LF "b" becomes "a" CR "&lt;cr&gt;b". Nothing or empty messages are ignored.
  ''' </summary>
  Public Shared Sub LogWithoutLineFeeds(ByVal szAppPath As String, ByVal eLogFile As eLogType, ByVal szMessage As String)
    ' Handle Strings with Line Feeds in them.
    Dim szNewMessage As String

    If Not szMessage Is Nothing AndAlso szMessage.Length > 0 Then
      szNewMessage = szMessage.Replace(vbLf, "<cr>")
      Log(szAppPath, eLogFile, szNewMessage)
    End If

  End Sub

  ''' <summary>
  ''' Silently ignores eNONE, a Nothing or empty path, and a Nothing or empty message. Errors from
  ''' the file write are swallowed, so logging never throws to the caller.
  ''' </summary>
  Public Shared Sub Log(ByVal szAppPath As String, ByVal eLogFile As eLogType, ByVal szMessage As String)
    Dim dtNow As DateTime

    If Not eLogFile = eLogType.eNONE Then
      If Not szAppPath Is Nothing AndAlso szAppPath.Length > 0 AndAlso _
         Not szMessage Is Nothing AndAlso szMessage.Length > 0 Then

        ' The time is taken before waiting for the lock, so it reflects when the call was made.
        ' Under contention, lines in a file can therefore appear slightly out of timestamp order.
        dtNow = DateTime.Now

        SyncLock m_objLock
          Try
            LogFileItem(szAppPath, dtNow, szMessage, eLogFile)
          Catch ex As Exception
          End Try
        End SyncLock
        If Not String.IsNullOrEmpty(m_szLogToIP) Then
          ' Runs on the calling thread after the file lock is released. Only the raw message is
          ' sent, without the date, time or thread fields. It is also sent when the type has no
          ' registered file.
          Call New cLogToIP(szMessage, m_szLogToIP).Start()
        End If

      End If
    End If

  End Sub

#End Region

#Region " Log Files object. "

  ''' <summary>
  ''' Per-type entry holding the file-name suffix and the flag that decides whether a start header
  ''' is due. One instance exists per type for the life of the process.
  ''' </summary>
  Private Class cLogFileType
    Private m_szFileName As String
    Private m_eLogID As eLogType
    Private m_bFirstLogEntry As Boolean
    Public ReadOnly Property FileName() As String
      Get
        ' Mapping Nothing to empty keeps the file-name and wildcard concatenations from failing.
        If m_szFileName Is Nothing Then
          Return String.Empty
        Else
          Return m_szFileName
        End If
      End Get
    End Property
    Public Property FirstLogEntry() As Boolean
      Get
        Return m_bFirstLogEntry
      End Get
      Set(ByVal Value As Boolean)
        m_bFirstLogEntry = Value
      End Set
    End Property
    Public Sub New(ByVal szFileName As String, ByVal eLogfileType As eLogType)
      m_szFileName = szFileName
      m_eLogID = eLogfileType
      ' Starts True so the first write for each type in a process run gets a start header.
      m_bFirstLogEntry = True
    End Sub
  End Class

#End Region

#Region " Initialising of the Log Files. "

  ' Purpose : Init the list of Log files.
  Public Shared Sub InitLogFiles()
    ' Fills the table only while it is empty, so repeated calls from the constructor,
    ' ClearOldLogFiles and each lookup only check the count. The lock stops two threads from
    ' filling it at once.
    SyncLock m_objLock
    If m_arrLogFiles.Count = 0 Then
      ' Suffixes do not always match the enum names, for example eCommideaLog writes to "Verifone"
      ' and eAcrelic to "Acrelec". The suffix is what appears on disk and in the cleanup wildcard,
      ' so each must be unique, or two types will share one file.
      AddLogFile("ClockOnClockOff", eLogType.eClockOnClockOffLog)
      AddLogFile("EposErrors", eLogType.eEposErrors)
      AddLogFile("RoomsSending", eLogType.eRoomSending)
      AddLogFile("WebVoucherAPI", eLogType.eWebVoucherAPI)
      AddLogFile("IngenicoErrors", eLogType.eIngenicoLog)
      AddLogFile("Verifone", eLogType.eCommideaLog)
      AddLogFile("WIFI", eLogType.eWIFILog)
      AddLogFile("LiveStore", eLogType.eLiveStore)
      AddLogFile("BioMetric", eLogType.eBioMetric)
      AddLogFile("CashDrawer", eLogType.eCashDrawer)
      AddLogFile("TimeServer", eLogType.eTimeServer)
      AddLogFile("WebOrders", eLogType.eWebOrders)
      AddLogFile("ReservationInterface", eLogType.eReservationInterface)
      AddLogFile("PostSalesData1", eLogType.ePostSalesDataLog1)
      AddLogFile("PostSalesData2", eLogType.ePostSalesDataLog2)
      AddLogFile("PrinterErrors", eLogType.ePrinterErrors)
      AddLogFile("WebVouchers", eLogType.eWebVouchers)
      AddLogFile("IRC", eLogType.eIRC)
      AddLogFile("TmxPort", eLogType.eTmxPort)
      AddLogFile("RawInput", eLogType.eRawInput)
      AddLogFile("HIDDevice", eLogType.eHIDDevice)
      AddLogFile("XMLSender", eLogType.eXMLSender)
      AddLogFile("PosLinkKV2", eLogType.ePosLinkKV2)
      AddLogFile("CompleteTransaction", eLogType.eCompleteTransaction)
      AddLogFile("Zapper", eLogType.eZapper)
      AddLogFile("PrintLog", eLogType.ePrintLog)
      AddLogFile("SaveReceipt", eLogType.eSaveReceipt)
      AddLogFile("ProcessItemsThread", eLogType.eProcessItemsThread)
      AddLogFile("ProcessJnlItemsThread", eLogType.eProcessJnlItemsThread)
      AddLogFile("DisplayPromptAdjustments", eLogType.eDisplayPromptAdjustments)
      AddLogFile("BillManager", eLogType.eBillManager)
      AddLogFile("PosServer", eLogType.ePosServer)
      AddLogFile("RecordSet", eLogType.eRecordSet)
      AddLogFile("WebServices", eLogType.eWebServices)
      AddLogFile("Network", eLogType.eNetworkReboot)
      AddLogFile("SetEnabledDisabledPLU", eLogType.eSetEnabledDisabledPLU)
      AddLogFile("MyCheck", eLogType.eMyCheck)
      AddLogFile("USBLog", eLogType.eUSBLog)
      AddLogFile("SerialLog", eLogType.eSerialLog)
      AddLogFile("HighLevelSoftware", eLogType.eHighLevelSoftware)
      AddLogFile("UDPReply", eLogType.eUDPReply)
      AddLogFile("EngineStart", eLogType.eEngineStart)
      AddLogFile("PSConnectLog", eLogType.ePSConnectLog)
      AddLogFile("EposTab", eLogType.eEposTab)
      AddLogFile("WorldPay", eLogType.eWorldPayLog)
      AddLogFile("WIFINew", eLogType.eWIFINew)
      AddLogFile("TCPClient", eLogType.eTCPClient)
      AddLogFile("StoreTrack", eLogType.eStoreTrack)
      AddLogFile("StoreTableOrTab", eLogType.eStoreTableOrTab)
      AddLogFile("ProcessLoyaltyMedia", eLogType.eProcessLoyaltyMedia)
      AddLogFile("PrintBillReceipt", eLogType.ePrintBillReceipt)
      AddLogFile("PrintVouchers", eLogType.ePrintVouchers)
      AddLogFile("PrintTickets", eLogType.ePrintTickets)
      AddLogFile("GetCompItem", eLogType.eGetCompItem)
      AddLogFile("ProximityReader", eLogType.eProximityReader)
      AddLogFile("SendTransactionsLog", eLogType.eSendTransactionsLog)
      AddLogFile("SendSalesFilesLog", eLogType.eSendSalesFilesLog)
      AddLogFile("SendJournalFilesLog", eLogType.eSendJournalFilesLog)
      AddLogFile("RenvaDexUpdatesLog", eLogType.eRenvaDexUpdates)
      AddLogFile("EODLog", eLogType.eEOD)
      AddLogFile("WebOrderStatus", eLogType.eSendWebOrderStatus)
      AddLogFile("YOYO", eLogType.eYOYO)
      AddLogFile("LicenceInfo", eLogType.eLicenceInfo)
      AddLogFile("EdtTermConfig", eLogType.eEditTermConfig)
      AddLogFile("Pepper", eLogType.ePepper)
      AddLogFile("VerifoneMSR", eLogType.eVerifoneMSR)
      AddLogFile("SplitBillByItem", eLogType.eSplitBillByItem)
      AddLogFile("SplitBill", eLogType.eSplitBillClerk)
      AddLogFile("RemoveServiceCharge", eLogType.eRemoveServiceCharge)
      AddLogFile("WriteSales", eLogType.eWriteSales)
      AddLogFile("TCPPrint", eLogType.eTCPPrint)
      AddLogFile("PaidInPaidOut", eLogType.ePaidInPaidOut)
      AddLogFile("HDDPatch", eLogType.eHDDPatch)
      AddLogFile("OPOS", eLogType.eOPOS)
      AddLogFile("BarCodes", eLogType.eBarCodes)
      AddLogFile("KeyboardInput", eLogType.eKeyboardInput)
      AddLogFile("HTTPSProtocols", eLogType.eHTTPSProtocols)
      AddLogFile("ComoLoyalty", eLogType.eComoLoyalty)
      AddLogFile("MagCardRules", eLogType.eMagCardRules)
      AddLogFile("WelcomeSystems", eLogType.eWelcomeSystemsPMS)
      AddLogFile("Fidelio", eLogType.eFidelio)
      AddLogFile("Welcome", eLogType.eWelcome)
      AddLogFile("EagleEye", eLogType.eEagleEye)
      AddLogFile("5Loyalty", eLogType.e5Loyalty)
      AddLogFile("RunProgram", eLogType.eRunProgram)
      AddLogFile("TimedEvents", eLogType.eTimedEvents)
      AddLogFile("Fishbowl", eLogType.eFishbowl)
      AddLogFile("RCloud", eLogType.eRCloud)
      AddLogFile("WaitingList", eLogType.eWaitingList)
      AddLogFile("SMS", eLogType.eSMS)
      AddLogFile("PaymentSense", eLogType.ePaymentSense)
      AddLogFile("Acrelec", eLogType.eAcrelic)
      AddLogFile("PLUStock", eLogType.ePLUStock)
      AddLogFile("RenvaDexConnection", eLogType.eRenvaDexConnection)
      AddLogFile("i700", eLogType.ei700)
      AddLogFile("Wastage", eLogType.eSaveWastage)
      AddLogFile("ExitApp", eLogType.eExitApp)
      AddLogFile("Steltronic", eLogType.eStellTronic)
      AddLogFile("TrackNULL", eLogType.eTrackNULL)
      AddLogFile("ToggleRequests", eLogType.eToggleRequests)
      AddLogFile("LogOnLogoff", eLogType.eLogonLogoff)
      AddLogFile("Functions", eLogType.eFunctions)
      AddLogFile("Micros", eLogType.eMicros)
      AddLogFile("Huggg", eLogType.eHuggg)
      AddLogFile("AllocateClerkSettings", eLogType.eAllocateClerkSettings)
      AddLogFile("Mews", eLogType.eMews)
      AddLogFile("Quinyx", eLogType.eQuinyx)
      AddLogFile("SplitBillBySeat", eLogType.eSplitBillBySeat)
      AddLogFile("eServiceEFT", eLogType.eEserviceEFT)
      AddLogFile("EndOfSession", eLogType.eEndOfSession)
      AddLogFile("GenericKiosk", eLogType.eGenericKiosk)
      AddLogFile("NewFileImportService", eLogType.eNewFileImportService)
      AddLogFile("iCoupon", eLogType.eiCoupon)
      AddLogFile("PollWebOrders", eLogType.ePollWeborders)
      AddLogFile("WaitBytes", eLogType.eWaitBytes)
      AddLogFile("DialogWait", eLogType.eDialogWait)
      AddLogFile("Soda", eLogType.eSoda)
      AddLogFile("GetTrack", eLogType.eGetTrack)
      AddLogFile("WebSocketConnection", eLogType.eWebSocketConnection)
      AddLogFile("VerifonePAT", eLogType.eVerifonePAT)
      AddLogFile("OpenTrack", eLogType.eOpenTrack)
      AddLogFile("SCardWrapper", eLogType.eSCardWrapper)
      AddLogFile("Loke", eLogType.eLoke)
      AddLogFile("ClearAllSales", eLogType.eClearAllSales)
      AddLogFile("PAX", eLogType.ePAX)
      AddLogFile("Atreemo", eLogType.eAtreemo)
      AddLogFile("SendTrackMsg", eLogType.eSendTrackMsg)
      AddLogFile("PagerComms", eLogType.ePagerComms)
      AddLogFile("AccessMenuManager", eLogType.eAccessMenuManager)
      AddLogFile("Adyen", eLogType.eAdyen)
      AddLogFile("CleanUpTrackMaster", eLogType.eCleanUpTrackMaster)
      AddLogFile("TescoAPI", eLogType.eTescoAPI)
      AddLogFile("PlaytechNeon", eLogType.ePlaytechNeon)
      AddLogFile("Viva", eLogType.eViva)
      AddLogFile("GlobalPayPAC", eLogType.eGlobalPayPAC)
      AddLogFile("ThankQ", eLogType.eThankQ)
      AddLogFile("Gamma", eLogType.eGamma)
      AddLogFile("RenvaDexAPI", eLogType.eRenvaDexAPI)
      AddLogFile("GuestPay", eLogType.eGuestPay)
      AddLogFile("Backup", eLogType.eBackup)
      AddLogFile("PaymentSensePAT", eLogType.ePaymentSensePat)
      AddLogFile("DojoApi", eLogType.eDojoApi)
      AddLogFile("FileImportService", eLogType.eOldFileImportService)
      AddLogFile("DrinksExchange", eLogType.eDrinksExchange)
      AddLogFile("RetailForce", eLogType.eRetailForce)
      AddLogFile("GuestVoucher", eLogType.eGuestVoucher)
      AddLogFile("KitchenBrains", eLogType.eKitchenBrains)
      AddLogFile("OrderGenie", eLogType.eOrderGenie)
      AddLogFile("VerifonePsdk", eLogType.eVerifonePsdk)
      AddLogFile("VerifonePsdkPat", eLogType.eVerifonePsdkPat)
      AddLogFile("InStoreOrders", eLogType.eInStoreOrders)
      AddLogFile("StockCountApi", eLogType.eStockCountApi)
      AddLogFile("WorldPayHosp", eLogType.eWorldPayHospitality)
      AddLogFile("SagePayPAC", eLogType.eSagePayPAC)
      AddLogFile("Sagem", eLogType.eSagem)
      AddLogFile("Service", eLogType.eService)
      AddLogFile("HeartBeat", eLogType.eHeartBeat)

    End If
    End SyncLock

  End Sub

  ''' <summary>
  ''' A type already present is skipped, so the first registration wins and a repeat cannot raise a
  ''' duplicate-key error.
  ''' </summary>
  Private Shared Sub AddLogFile(ByVal szFileName As String, ByVal eType As eLogType)

    If Not m_arrLogFiles.ContainsKey(eType) Then
      m_arrLogFiles.Add(eType, New cLogFileType(szFileName, eType))
    End If

  End Sub

  ''' <summary>
  ''' All state is Shared, so an instance is not needed to log. Constructing one only makes sure the
  ''' table is filled.
  ''' </summary>
  Public Sub New()

    InitLogFiles()

  End Sub

#End Region

  ''' <summary>
  ''' Carries one message and one target address for a single UDP send, run by Start.
  ''' </summary>
  Private Class cLogToIP

    Private m_szMessage As String
    Private m_szIP As String

    ''' <summary>
    ''' Sends the text as one IPv4 UDP datagram to port 6000 and returns True only if more than zero
    ''' bytes went out. iSendPort is only tested for being above zero. An IPv6 literal parses but
    ''' cannot be used with this InterNetwork socket, so SendTo throws and the result is False.
    ''' </summary>
    Private Function DataTransmit(ByVal szText As String, ByVal IP As String) As Boolean

      Dim byteArray() As Byte

      ' Send this to another computer.
      Dim swSendMsg As System.Net.Sockets.Socket
      Dim ipepAddress As System.Net.IPEndPoint
      Dim iRetVal As Integer
      Dim iTotalBytesSent As Integer = 0

      Dim iUDPPort As Integer = 6000
      Dim iSendPort As Integer = 6001

      Try
        byteArray = ConvertStringToByteArray(szText)
      Catch ex As Exception
        byteArray = Nothing
      End Try

      If Not byteArray Is Nothing Then
        Try
          swSendMsg = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Dgram, System.Net.Sockets.ProtocolType.Udp)
          ' Two-second timeouts stop a blocked send from holding m_objIPLock, and with it every
          ' other thread's forwarding, for long.
          swSendMsg.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.ReceiveTimeout, 2000)
          swSendMsg.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.SendTimeout, 2000)

        Catch ex As Exception
          swSendMsg = Nothing
        End Try

        If Not swSendMsg Is Nothing Then

          If iSendPort > 0 Then
            swSendMsg.EnableBroadcast = True
            swSendMsg.SendBufferSize = 65010
            swSendMsg.ReceiveBufferSize = 65010
            Try
              ipepAddress = New System.Net.IPEndPoint(System.Net.IPAddress.Parse(IP), iUDPPort)
            Catch ex As Exception
              ipepAddress = Nothing
            End Try

            If Not ipepAddress Is Nothing Then
              Try
                iRetVal = swSendMsg.SendTo(byteArray, 0, byteArray.Length, System.Net.Sockets.SocketFlags.None, ipepAddress)
              Catch ex As Exception
                ' -99 marks a failed send; any non-positive result leaves iTotalBytesSent at 0, so
                ' the function returns False.
                iRetVal = -99
              End Try
              If iRetVal > 0 Then
                iTotalBytesSent += iRetVal
              End If
            End If
          End If

          Try
            ' A new socket is created and closed for every message, so no socket state is kept
            ' between sends.
            swSendMsg.Close()
          Catch ex As Exception

          End Try

        End If

      End If
      If iTotalBytesSent > 0 Then
        Return True
      Else
        Return False
      End If

    End Function

    ''' <summary>
    ''' No thread is started despite the name, so the send completes before Log returns.
    ''' </summary>
    Public Sub Start()
      DoWork()
    End Sub

    Private Sub DoWork()

      ' Serialises sends from all threads. The Boolean result of DataTransmit is ignored, so a
      ' failed send is not reported.
      SyncLock m_objIPLock
        Try
          DataTransmit(m_szMessage, m_szIP)
        Catch ex As Exception
        End Try
      End SyncLock

    End Sub

    Public Sub New(ByVal szMessage As String, ByVal szIP As String)

      m_szMessage = szMessage
      m_szIP = szIP

    End Sub
  End Class

End Class
