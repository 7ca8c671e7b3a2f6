' Writes journal lines to text files under the application folder, either the shared
' Journal\Journal.txt or a uniquely named file in HandHeldSalesToSend, and can copy each line into
' a cSalesFileWriter send file. An instance is used by queuing cTransItem objects with AddItem or
' AddAllItem and then calling ProcessItems, which stamps every queued item with the transaction's
' details and writes them through ProcessItemsThread, either on a new lowest-priority thread or
' inline. The shared routines build one-off manual entries, append an external journal file, or
' move Journal.txt aside into a dated copy. Every writer takes the shared m_DBUpdateLock and
' raises m_iProcessThreadCount while inside it. A journal file created by these writers starts
' with a header line of fields separated by ChrW(31).
Option Strict Off
Option Explicit On

Imports CustomControl.FunctionsXML
Imports System.IO

Public Class cJournalFile

#Region "Class Lock Items"

    ''' <summary>
    ''' Shared across all instances and shared calls, so only one routine at a time writes to the
    ''' journal or send files, whichever instance or thread it runs on.
    ''' </summary>
    Private Shared m_DBUpdateLock As New Object()
    ''' <summary>
    ''' Held only while a process marker file is named and created, so marker names built from the
    ''' current time are taken one caller at a time.
    ''' </summary>
    Private Shared m_MarkerUpdateLock As New Object()
    ''' <summary>
    ''' Number of writers currently inside m_DBUpdateLock, raised on entry and lowered after the Try
    ''' block. It is read before the lock is taken only to log a warning when another writer is
    ''' already running; it never blocks or skips a write.
    ''' </summary>
    Private Shared m_iProcessThreadCount As Integer = 0

#End Region

#Region "Class Item"

    ''' <summary>
    ''' Pairs a queued cTransItem with the transaction details that ProcessItems stamps on it, which
    ''' ProcessTheItem later passes to CreateJournalDataLine.
    ''' </summary>
    Private Class cJournalItem

        Public m_objItem As cTransItem
        Public m_bTraining As Boolean
        Public m_bEngineer As Boolean
        Public m_bWastage As Boolean

        Private m_szTransKey As String = String.Empty

        Public m_dSubTotal As Double
        Public m_eTrackType As cTransaction.eTrackType
        Public m_lTrackOffset As Long
        Private m_szThisIPAddress As String = String.Empty
        Public m_lRCount As Long
        Public m_lTransNo As Long
        Public m_lTransPos As Long
        Public m_lBillNo As Long
        Public m_iTransCustomerCount As Integer

        ''' <summary>
        ''' The getter turns a stored Nothing into an empty string, so readers always get a usable
        ''' string even after Nothing was assigned.
        ''' </summary>
        Public Property ThisIPAddress() As String
            Get
                If (m_szThisIPAddress Is Nothing) Then
                    m_szThisIPAddress = String.Empty
                End If
                Return m_szThisIPAddress
            End Get
            Set(ByVal Value As String)
                m_szThisIPAddress = Value
            End Set
        End Property

        ''' <summary>
        ''' As with ThisIPAddress, a stored Nothing is replaced by an empty string on read, so
        ''' ProcessTheItem can hand the key on without a null check.
        ''' </summary>
        Public Property TransKey() As String
            Get
                If (m_szTransKey Is Nothing) Then
                    m_szTransKey = String.Empty
                End If
                Return m_szTransKey
            End Get
            Set(ByVal Value As String)
                m_szTransKey = Value
            End Set
        End Property

    End Class

#End Region

#Region "Variables"

    ''' <summary>
    ''' Items queued by AddItem. ProcessItemsThread writes them first and clears the list only after
    ''' a write pass reaches its end inside the lock.
    ''' </summary>
    Private m_arrItems As ArrayList = New ArrayList
    ''' <summary>
    ''' Items queued by AddAllItem. They are written after m_arrItems, continuing the same line
    ''' numbering, and are cleared at the same point.
    ''' </summary>
    Private m_arrAllItems As ArrayList = New ArrayList
    ''' <summary>
    ''' This field and those below are copied from the ProcessItems arguments, because
    ''' ProcessItemsThread takes no parameters and must read everything from the instance, possibly
    ''' on another thread.
    ''' </summary>
    Private m_dtBusDate As Date
    Private m_objThisEcr As cECRRec = Nothing
    Private m_bOnThread As Boolean         'flag indicating wether or not we are executing on background thread
    Private m_szAppPath As String = String.Empty      'our .EXE's folder
    Private m_bSendTransactions As Boolean         'flag indicating wether or not we need to write Send file
    ''' <summary>
    ''' Greater than zero switches ProcessItemsThread to the HandHeldSalesToSend folder with a
    ''' unique file name and turns the send copy off.
    ''' </summary>
    Private m_iSendSalesToTerminal As Integer         'flag indicating wether we are working with hh or terminal
    Private m_iThisEcrNo As Integer = 0         'terminal id currently using
    Private m_iSessionNo As Integer = 0
    Private m_bSalesByTransaction As Boolean
    Private m_bFinal As Boolean
    ''' <summary>
    ''' Set from the caller's argument, so ShowError records errors on the caller's object,
    ''' including errors raised later on the background thread.
    ''' </summary>
    Private m_objPosError As cPosError = Nothing
    Private m_szThisTerminalDesc As String = String.Empty 'current terminal description
#End Region

#Region "Add Item"

    ''' <summary>
    ''' add item to current transaction journal list
    ''' </summary>
    ''' <param name="objItem">current trans item</param>
    Public Sub AddItem(ByVal objItem As cTransItem, ByVal dtBusDate As Date)

        ' A Nothing item is ignored. Only the item reference is stored here; ProcessItems fills in
        ' the transaction details later.
        If (objItem Is Nothing = False) Then

            Dim objNewItem As New cJournalItem

            objNewItem.m_objItem = objItem

            m_arrItems.Add(objNewItem)

        End If

    End Sub

    ''' <summary>
    ''' Works like AddItem, but queues into m_arrAllItems, which ProcessItemsThread writes after
    ''' m_arrItems and passes to ProcessTheItem with bFinalLine True.
    ''' </summary>
    Public Sub AddAllItem(ByVal objItem As cTransItem, ByVal dtBusDate As Date)
        ''' <summary>
        ''' add item to current all journal list
        ''' </summary>
        ''' <param name="objItem">current trans item</param>

        If (objItem Is Nothing = False) Then

            Dim objNewItem As New cJournalItem

            objNewItem.m_objItem = objItem
            m_arrAllItems.Add(objNewItem)

        End If

    End Sub

#End Region

#Region "Construction"

    Public Sub New()

        MyBase.New()

    End Sub

#End Region

#Region "Process Items"

    ''' <summary>
    ''' write append current journal file to current transaction
    ''' </summary>
    ''' <param name="szAppPath">our .EXE folder</param>
    ''' <param name="bOnThread">true/false</param>
    Public Function ProcessItems(ByVal szAppPath As String, ByVal dtBusDate As Date, ByVal bSendTransactions As Boolean, ByRef objTransaction As cTransaction _
                                 , ByVal objThisEcr As cECRRec, ByVal bAlertOnError As Boolean, ByVal iSendSalesToTerminal As Integer, _
                                 ByVal bOnThread As Boolean, ByVal lTransactionNo As Long, ByVal bSalesByTransaction As Boolean, ByVal bFinal As Boolean, _
                                 ByRef objPosError As cPosError, ByVal iSessionNo As Integer) As Boolean

        ' Every argument is stored before any check, because ProcessItemsThread reads them only
        ' from these fields.
        m_iSendSalesToTerminal = iSendSalesToTerminal

        m_bSendTransactions = bSendTransactions
        m_szAppPath = szAppPath

        m_dtBusDate = dtBusDate
        m_objThisEcr = objThisEcr
        m_bOnThread = bOnThread
        m_bSalesByTransaction = bSalesByTransaction
        m_bFinal = bFinal
        m_objPosError = objPosError
        m_iSessionNo = iSessionNo

        ' The cLog calls in this method and in ProcessItemsThread are made only for final calls,
        ' which traces completion of a transaction through the write.
        If (bFinal) Then cLog.Log(m_szAppPath, cLog.eLogType.eCompleteTransaction, "In ProcessItems 1")
        'ignore the transaction level, we just add the entries as they come in, the transaction level only has relevance to oru 'frontline' journal
        If (m_bSalesByTransaction = True) And (m_bFinal = False) Then
            ' In sales-by-transaction mode a non-final call writes nothing and reports success.
            ' The queued items stay in both lists, so a later final call on the same instance
            ' writes them all.
            Return True
        End If

        ' Without a terminal record nothing is written and False is returned; the queued items
        ' stay in place.
        If (m_objThisEcr Is Nothing) Then Return False

        m_iThisEcrNo = m_objThisEcr.EcrNo
        m_szThisTerminalDesc = m_objThisEcr.Description

        If (m_szAppPath Is Nothing) Then m_szAppPath = String.Empty
        ' Every output path is built by prefixing this folder, so an empty path fails instead of
        ' writing relative to the working directory.
        If (m_szAppPath.Length < 1) Then Return False

        Dim dSubTotal As Double = 0
        Dim lFileOffset As Long = 0
        Dim lRCount As Long = 0
        Dim szTransGuid As String = String.Empty

        ' These values are shared by every item in this call. With no transaction a new GUID is
        ' made, so the lines written by this call still share one key while subtotal, RCount and
        ' file offset stay 0.
        If (objTransaction Is Nothing = False) Then
            dSubTotal = objTransaction.SaleTotal(False, True)
            lRCount = objTransaction.RCount
            szTransGuid = objTransaction.TransactionGUID
            lFileOffset = objTransaction.TransactionPos
        Else
            Dim objGuid As Guid = Guid.NewGuid()
            szTransGuid = objGuid.ToString()
        End If

        Dim szThisIPAddress As String = String.Empty
        If (objThisEcr Is Nothing = False) Then
            szThisIPAddress = objThisEcr.IPAddress
        End If


        Dim objItem As cJournalItem
        ' The transaction fields are overwritten only when a transaction is given. Otherwise they
        ' keep their current values, which are False and 0 for a freshly queued item.
        For Each objItem In m_arrItems

            objItem.m_dSubTotal = dSubTotal

            If (objTransaction Is Nothing = False) Then
                objItem.m_iTransCustomerCount = objTransaction.Transactions.Count
                objItem.m_eTrackType = objTransaction.TrackType
                objItem.m_lTrackOffset = objTransaction.Offset
                objItem.m_lBillNo = objTransaction.BillNo
                objItem.m_bTraining = objTransaction.TrainingTrack
                objItem.m_bEngineer = objTransaction.EngineerTrack
                objItem.m_bWastage = objTransaction.WastageFlags.IsWastage
            End If

            objItem.TransKey = szTransGuid
            objItem.m_lRCount = lRCount
            objItem.m_lTransNo = lTransactionNo
            objItem.ThisIPAddress = szThisIPAddress
            objItem.m_lTransPos = lFileOffset

        Next

        ' Same stamping as above for the second list, so both lists carry identical transaction
        ' details.
        For Each objItem In m_arrAllItems

            objItem.m_dSubTotal = dSubTotal

            If (objTransaction Is Nothing = False) Then
                objItem.m_iTransCustomerCount = objTransaction.Transactions.Count
                objItem.m_eTrackType = objTransaction.TrackType
                objItem.m_lTrackOffset = objTransaction.Offset
                objItem.m_lBillNo = objTransaction.BillNo
                objItem.m_bTraining = objTransaction.TrainingTrack
                objItem.m_bEngineer = objTransaction.EngineerTrack
                objItem.m_bWastage = objTransaction.WastageFlags.IsWastage
            End If

            objItem.TransKey = szTransGuid
            objItem.m_lRCount = lRCount
            objItem.m_lTransNo = lTransactionNo
            objItem.ThisIPAddress = szThisIPAddress
            objItem.m_lTransPos = lFileOffset

        Next

        If (bFinal) Then cLog.Log(m_szAppPath, cLog.eLogType.eCompleteTransaction, "In ProcessItems 2")
        Dim bOK As Boolean = True

        'if we want to timer control, start by using a thread
        If (bOnThread) Then
            If (bFinal) Then cLog.Log(m_szAppPath, cLog.eLogType.eCompleteTransaction, "ProcessItems Start OnThread")

            ' The thread runs ProcessItemsThread on this same instance. This method returns as
            ' soon as the thread starts, so True here means only that it started; write failures
            ' then surface only through ShowError and the log.
            Dim objProcessItemsThread As New Threading.Thread(AddressOf ProcessItemsThread)
            objProcessItemsThread.Name = "JournalFile ProcessItemsThread"
            ' Lowest priority keeps file writing from competing with the calling thread.
            objProcessItemsThread.Priority = Threading.ThreadPriority.Lowest

            Try
                objProcessItemsThread.Start()
                bOK = True
            Catch ex As Exception
                ' A failed start is reported through ShowError, which also sets HaltApplication on
                ' the caller's error object.
                ShowError("Journal Error", "Journal Thread Start Error: " + ex.Message)
                bOK = False
            End Try
            If (bFinal) Then cLog.Log(m_szAppPath, cLog.eLogType.eCompleteTransaction, "ProcessItems End OnThread")

        Else
            ' Inline processing returns True whatever the write outcome; failures are reported
            ' only through ShowError.
            ProcessItemsThread()
            bOK = True
        End If

        Return bOK

    End Function

    ''' <summary>
    ''' Fills in the caller's cPosError when one was given, marking HasError and HaltApplication,
    ''' and always logs the title and message to the EPOS error log.
    ''' </summary>
    Private Sub ShowError(ByVal szTitle As String, ByVal szMsg As String)

        If (m_objPosError Is Nothing = False) Then
            m_objPosError.Title = szTitle
            m_objPosError.HasError = True
            m_objPosError.HaltApplication = True
            m_objPosError.ErrorMessage = szMsg
        End If

        cLog.Log(m_szAppPath, cLog.eLogType.eEposErrors, szTitle & " - " & szMsg)

    End Sub

#End Region

#Region " Renvadex Reset "

    ''' <summary>
    ''' takes the journal file and copies it to the renvadex folder for later inclusion
    ''' in the RenvaDex Reset stuff
    ''' </summary>
    ''' <param name="szAppPath"></param>
    ''' <param name="dtBusDate"></param>
    ''' <param name="objThisEcr"></param>
    ''' <param name="szCopyFolder"></param>
    ''' <remarks></remarks>
    Public Shared Sub ResetJournal(ByVal szAppPath As String, ByVal objThisEcr As cECRRec, ByRef objClerk As cClerkRec, _
                                   ByVal dtBusDate As Date, ByVal szCopyFolder As String, ByVal iSessionNo As Integer, ByVal eLogID As cLog.eLogType)

        Dim szJournalFolder As String
        Dim szJournalFile As String
        Dim i As Integer
        Dim szNumber As String

        ' Paths are built by string concatenation, so szAppPath is expected to end with a
        ' backslash.
        szJournalFolder = szAppPath & "Journal\"
        ' The counter starts at 1 with an empty suffix, so the first candidate name is the plain
        ' yyyymmdd stamp and the first suffixed try is _02.
        i = 1 : szNumber = ""

        Dim szDatestamp As String = ""
        Dim szRenvadexFolder As String = szAppPath & "Journal\" & szCopyFolder & "\"

        cLog.Log(szAppPath, eLogID, "Resetting Journal For Date: " & cUtilities.FormatDateString(dtBusDate, False, "/"))

        ' Tries yyyymmdd, then yyyymmdd_02, yyyymmdd_03 and so on until a name is free. For
        ' example, if the plain stamp and _02 already exist as .txt files in the copy folder, the
        ' journal is saved under the _03 name.
        While (True)
            szDatestamp = dtBusDate.Year.ToString() & dtBusDate.Month.ToString().PadLeft(2, "0"c) & dtBusDate.Day.ToString().PadLeft(2, "0"c) & szNumber

            ' The loop ends only when a free name is found; it has no upper limit on the suffix.
            If (cUtilities.FileExists(szRenvadexFolder & szDatestamp & ".txt")) = False Then Exit While

            i += 1 : szNumber = "_" & i.ToString.PadLeft(2, "0"c)

        End While

        ' Journal.txt is moved only when the Journal folder exists. The copy folder is created
        ' first, and the move result is only logged, so a failed move does not stop the reset line
        ' from being written.
        If (cUtilities.DirectoryExists(szJournalFolder) = True) Then

            cUtilities.CreateFolder(szRenvadexFolder)
            cLog.Log(szAppPath, eLogID, "Resetting Journal Using File: " & szRenvadexFolder & szDatestamp & ".txt")

            ' After a successful move there is no Journal.txt, so the next journal write creates a
            ' new file and starts it with a header line.
            If (cUtilities.MoveFileEx(szJournalFolder & "Journal.txt", szRenvadexFolder & szDatestamp & ".txt") = True) Then

                cLog.Log(szAppPath, eLogID, "Resetting Journal OK")

            Else

                cLog.Log(szAppPath, eLogID, "Resetting Journal Fail")

            End If

        End If

        'write the reset line
        If (objThisEcr Is Nothing = False) Then
            ' With no current transaction this overload builds a throwaway instance and processes
            ' it with bOnThread True, so the reset line is written on a background thread after
            ' this method returns.
            AddJournalEntry(szAppPath, "** " & cUsrTxt.Txt("RESET ALL SALES") & " **", cTransaction.eManualJournalTypes.eClearAllSales, objThisEcr, objClerk, Nothing, True, 0, 0, Nothing, iSessionNo, 0)
        End If

        'now delete all files greater that 24 hours old (makes no difference if we have been renvadex reset)
        cUtilities.DeleteFilesFromFolder(szAppPath & "Journal\" & szCopyFolder, "*.txt", 100)

    End Sub

#End Region

#Region " Append External Journal "

    ''' <summary>
    ''' append a previously saved journal file onto the end of our own
    ''' </summary>
    ''' <param name="szAppPath">our .EXE folder</param>
    ''' <returns>true/false</returns>
    Public Shared Function AppendJournal(ByVal szAppPath As String, ByVal dtBusDate As Date, ByVal szFile As String, _
                                         ByVal objThisEcr As cECRRec, ByVal bSendSalesToRenvaDex As Boolean, ByVal iFromTerminal As Integer, _
                                         ByVal iSessionNo As Integer) As Boolean
        ' Stays True when objThisEcr is Nothing, because nothing is attempted in that case.
        Dim bOK As Boolean = True

        ' Only a warning; the code below still waits on the lock.
        If (m_iProcessThreadCount > 0) Then
            cLog.Log(szAppPath, cLog.eLogType.eEposErrors, "Warning #3 In Process For Journal Already")
        End If

        ' Takes the same lock as ProcessItemsThread and AddJournalEntryArray, so appended lines
        ' never interleave with lines from other writers.
        SyncLock m_DBUpdateLock

            m_iProcessThreadCount += 1

            Try

                If (objThisEcr Is Nothing) = False Then

                    ' The target is always the main Journal.txt; dtBusDate is used only for the
                    ' send copy.
                    Dim szJournalFile As String = szAppPath & "Journal\Journal.txt"
                    Dim bNewJournal As Boolean = False
                    Dim szJournalData As String
                    Dim fJournalOutput As StreamWriter = Nothing
                    Dim fsJournalExternal As StreamReader = Nothing
                    Dim szLine As String = Nothing
                    Dim objRenvaDexSendFile As cSalesFileWriter = Nothing
                    Dim objLines As New ArrayList

                    ' Whether the file exists is checked before the writer is opened, so a header
                    ' is written only to a journal this call creates.
                    If (cUtilities.FileExists(szJournalFile) = False) Then
                        bNewJournal = True
                    Else
                        bNewJournal = False
                    End If

                    Dim szUniqueId As String = objThisEcr.EcrNo

                    ' If the external file can't be opened, False is returned and the journal is
                    ' left untouched.
                    fsJournalExternal = cUtilities.OpenFileStreamReader(szFile, Nothing)

                    If (fsJournalExternal Is Nothing = False) Then

                        fJournalOutput = cUtilities.OpenStreamWriter(szJournalFile, True, False)

                        If (fJournalOutput Is Nothing = False) Then

                            ' The header holds "0", terminal number, terminal description, the
                            ' current date and the short time, separated by ChrW(31).
                            If (bNewJournal = True) Then
                                Try
                                    Dim dtNow As Date = Date.Now
                                    fJournalOutput.WriteLine("0" & ChrW(31) & objThisEcr.EcrNo & ChrW(31) & objThisEcr.Description & ChrW(31) & _
                                                             cUtilities.FormatDateString(dtNow, False, "/") & ChrW(31) & dtNow.ToShortTimeString())
                                Catch ex As Exception

                                End Try

                            End If

                            'lets open the external file and append it...

                            Do

                                ' A read error is treated as end of file, so a partly unreadable
                                ' source is appended only up to the failing line.
                                Try
                                    szLine = fsJournalExternal.ReadLine()
                                Catch ex As Exception
                                    szLine = Nothing
                                End Try

                                If (szLine Is Nothing) Then Exit Do

                                ' A failed write is skipped, but the line is still collected
                                ' below, so the send copy can hold lines the journal lacks.
                                Try
                                    fJournalOutput.WriteLine(szLine)
                                Catch ex As Exception

                                End Try

                                ' Lines are kept in memory so the send copy can be written after
                                ' both files are closed.
                                objLines.Add(szLine)

                            Loop

                            cUtilities.CloseStreamWriter(fJournalOutput)

                        Else
                            bOK = False
                        End If

                        cUtilities.CloseStreamReader(fsJournalExternal)

                    Else
                        bOK = False
                    End If

                    ' The send copy is made only when both files opened. It is tagged with
                    ' iFromTerminal and iSessionNo rather than this terminal's number.
                    If (bOK = True) And (bSendSalesToRenvaDex = True) Then

                        ' The writer is always Nothing at this point, so each call creates its own
                        ' send file.
                        If (objRenvaDexSendFile Is Nothing = True) Then
                            objRenvaDexSendFile = New cSalesFileWriter(cSalesFileWriter.eNumType.eJournalDataToSend, szAppPath, dtBusDate, iFromTerminal, iSessionNo, "jnl")
                            objRenvaDexSendFile.OpenFile()
                        End If

                        For Each szLine In objLines
                            objRenvaDexSendFile.WriteLine(szLine)
                        Next

                        objRenvaDexSendFile.CloseFile()

                    End If

                End If

            Catch ex As Exception

            End Try

            ' Lowered after the Try block, so the count is restored even when an exception was
            ' swallowed.
            m_iProcessThreadCount -= 1

        End SyncLock

        Return bOK

    End Function

#End Region

#Region "Item Processing"

    ''' <summary>
    ''' Builds one journal line from a queued item and writes it to fs and, when asked, to the send
    ''' file. iLineNo is ByRef and advances for every item that has a cTransItem, even when it
    ''' yields no text, so numbering continues across both lists. The send writer is ByRef so it is
    ''' created on first use and reused for later items; the caller closes it.
    ''' </summary>
    Private Sub ProcessTheItem(ByVal objProcessItem As cJournalItem, ByRef iLineNo As Integer, ByRef fs As StreamWriter, _
                ByVal bSendToRenvadex As Boolean, ByRef objRenvaDexSendFile As cSalesFileWriter, ByVal bFinalLine As Boolean)

        If (objProcessItem Is Nothing = False) Then

            If (objProcessItem.m_objItem Is Nothing = False) Then

                Dim szTransKey As String = objProcessItem.TransKey
                Dim lBillNo As Long = objProcessItem.m_lBillNo
                Dim eTrackType As cTransaction.eTrackType = objProcessItem.m_eTrackType
                Dim lTrackOffset As Long = objProcessItem.m_lTrackOffset
                Dim szJournalEntry As String = String.Empty

                ' The item's own values win over the stamped ones when set: a non-empty GUID, a
                ' positive bill number or offset, or a non-zero track type. For example, a stamped
                ' bill number of 0 with an item BillNo of 17 writes 17.
                If (objProcessItem.m_objItem.TransactionGUID.Length > 0) Then
                    szTransKey = objProcessItem.m_objItem.TransactionGUID
                End If

                If (objProcessItem.m_objItem.BillNo > 0) Then
                    lBillNo = objProcessItem.m_objItem.BillNo
                End If

                If (objProcessItem.m_objItem.TrackOffset > 0) Then
                    lTrackOffset = objProcessItem.m_objItem.TrackOffset
                End If

                If (objProcessItem.m_objItem.TrackType <> 0) Then
                    eTrackType = objProcessItem.m_objItem.TrackType
                End If

                ' All other fields come from the values ProcessItems stamped on the item; the line
                ' number is the running iLineNo.
                szJournalEntry = objProcessItem.m_objItem.CreateJournalDataLine(szTransKey, objProcessItem.m_lTransNo, lBillNo, eTrackType, _
                                                                    lTrackOffset, objProcessItem.m_dSubTotal, objProcessItem.m_bTraining, _
                                                                        objProcessItem.ThisIPAddress, objProcessItem.m_lRCount, objProcessItem.m_lTransPos, _
                                                                        objProcessItem.m_bWastage, objProcessItem.m_bEngineer, objProcessItem.m_iTransCustomerCount, False, iLineNo)

                iLineNo += 1

                ' An empty line from CreateJournalDataLine means nothing is written to either file
                ' for this item.
                If (szJournalEntry.Length > 0) Then

                    'write file value
                    Try
                        ' A journal write failure is reported, and the item is still passed on to
                        ' the send file.
                        fs.WriteLine(szJournalEntry)
                    Catch ex As Exception
                        ShowError("Journal Error", "Failed To Write Journal Data")
                    End Try

                    If (bSendToRenvadex = True) Then

                        ' The send writer is opened with this instance's app path, business date,
                        ' terminal number and session number. An open failure is reported, and
                        ' WriteLine is still called below, reporting its own failure.
                        If (objRenvaDexSendFile Is Nothing = True) Then
                            objRenvaDexSendFile = New cSalesFileWriter(cSalesFileWriter.eNumType.eJournalDataToSend, m_szAppPath, m_dtBusDate, m_iThisEcrNo, m_iSessionNo, "jnl")
                            If (objRenvaDexSendFile.OpenFile() = False) Then
                                ShowError("Journal Error", "Failed To Open File: " & objRenvaDexSendFile.FileNameUsed)
                            End If
                        End If

                        If (objRenvaDexSendFile.WriteLine(szJournalEntry) = False) Then
                            ShowError("Journal Error", "Failed To Write Journal Data")
                        End If

                    End If

                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' add items from our list to our files
    ''' </summary>
    Private Sub ProcessItemsThread()

        ' Kept outside the locks so the marker can be deleted after the writing finishes.
        Dim szMarkerFile As String = String.Empty

        ' Only a warning; this thread then waits on m_DBUpdateLock like any other writer.
        If (m_iProcessThreadCount > 0) Then
            cLog.Log(m_szAppPath, cLog.eLogType.eProcessJnlItemsThread, "Warning #1 In Process For Journal Already")
        End If

        If (m_bFinal) Then
            cLog.Log(m_szAppPath, cLog.eLogType.eProcessJnlItemsThread, "In ProcessItemsThread Count = " & m_iProcessThreadCount)
        End If

        'ensure we have a file in process status for backup purposes
        SyncLock (m_MarkerUpdateLock)
            ' A time-named .JPM marker exists under ProcessMarkers while the items are written and
            ' is deleted at the end. The 30 ms sleep is held under the marker lock, so consecutive
            ' callers take their timestamps at least 30 ms apart. Marker errors are ignored and
            ' never stop the write.
            Try
                'pause thread while we wait for a new millisecond
                System.Threading.Thread.Sleep(30)
                Dim dtNow As Date = Date.Now
                szMarkerFile = m_szAppPath & "ProcessMarkers\" & cUtilities.CreateDateTimeString(dtNow, False) & ".JPM"
                cUtilities.AddMarkerFile(szMarkerFile, dtNow.ToString())
            Catch ex As Exception
            End Try
        End SyncLock

        ' All file writing and the clearing of both lists happen under this shared lock, so a
        ' second instance or a shared writer waits until this pass ends.
        SyncLock m_DBUpdateLock

            m_iProcessThreadCount += 1

            Try


                Dim szWriteTime As String = String.Empty
                Dim objProcessItem As cJournalItem
                Dim fs As StreamWriter = Nothing
                Dim objRenvaDexSendFile As cSalesFileWriter = Nothing

                '170809
                'this is to allow us to append sales to the hh send files so that we use the same method to
                'send both sales and journal entries to handheld as well as to sto
                'Now, the odd bit. We want to write the sales file with no data reduction in case there is a 'crash' between the
                'time the file is written and when we attempt to send the file to a handheld(s). If this file is modified before
                'it is sent to the hh (and we have sent some already) then we will create a seperate file in the same way as we
                'would to a server.
                '(note to self : just how we manage to prevent duplicate sales getting in we need to sort out)
                '170909
                'conversely we must not include 'free' credit card transactions as the above is changed so that the other files
                'are written with transaction information removed.
                Dim szDataFolder As String = "Journal\"   'info for location of file
                Dim szSendFile As String = String.Empty
                Dim szDestination As String = "Journal"
                Dim bNewJournal As Boolean = False
                Dim szFileExt As String = "txt"
                ' Local copies let handheld mode turn the send copy off without changing the
                ' instance fields.
                Dim bSendTransactions As Boolean = m_bSendTransactions
                Dim iThisTerminal As Integer = m_iThisEcrNo

                ' Handheld mode names the file from the business date as yyyymmdd, the terminal
                ' number padded to three digits, a dash and a new GUID; for terminal 7 it is the
                ' yyyymmdd stamp, then 007-, then the GUID. The .{d} extension is used while
                ' writing, no header is written and no send copy is made.
                If (m_iSendSalesToTerminal > 0) Then

                    szDataFolder = "HandHeldSalesToSend\"   'info for location of file
                    szDestination = String.Empty
                    szDestination += m_dtBusDate.Year.ToString
                    szDestination += m_dtBusDate.Month.ToString.PadLeft(2, "0"c)
                    szDestination += m_dtBusDate.Day.ToString.PadLeft(2, "0"c)
                    szDestination += m_iThisEcrNo.ToString.PadLeft(3, "0"c)
                    szDestination += "-" & Guid.NewGuid.ToString

                    szFileExt = "{d}"

                    bSendTransactions = False
                    bNewJournal = False

                End If

                ' The folder is created before opening, so a missing Journal or
                ' HandHeldSalesToSend folder doesn't make the open fail.
                szDataFolder = m_szAppPath & szDataFolder       'build the folder path
                cUtilities.CreateFolder(szDataFolder) 'ensure folder exists

                szDestination = szDataFolder & szDestination

                ' In journal mode the existence check comes before opening, because opening
                ' creates the file and would hide that it is new.
                If (m_iSendSalesToTerminal < 1) Then

                    If (cUtilities.FileExists(szDestination & "." & szFileExt) = False) Then
                        bNewJournal = True
                    Else
                        bNewJournal = False
                    End If

                    fs = cUtilities.OpenStreamWriter(szDestination & "." & szFileExt, True, False)

                Else

                    fs = cUtilities.OpenStreamWriter(szDestination & "." & szFileExt, True, False, Nothing)

                End If

                If (fs Is Nothing = False) Then
                    Dim szTransGuid As String = String.Empty

                    ' The header holds "0", terminal number, terminal description, the current
                    ' date and the short time, separated by ChrW(31).
                    If (bNewJournal = True) Then
                        Try
                            Dim dtNow As Date = Date.Now
                            fs.WriteLine("0" & ChrW(31) & m_iThisEcrNo & ChrW(31) & m_szThisTerminalDesc & _
                                                ChrW(31) & cUtilities.FormatDateString(dtNow, False, "/") & ChrW(31) & dtNow.ToShortTimeString())
                        Catch ex As Exception
                        End Try
                    End If

                    'write out the new data file, we will add CRLF to correctly format the file
                    'initially this is not going to write a transaction header entry, in the interests of keeping the additional data in the users journal
                    'to a minimum. This alows the journal to show only the summary sales figures and not separate and detailed transactions as this adds
                    'enormous amounts of data with little real information or understanding 
                    Dim iLineNo As Integer = 0

                    If (m_arrItems Is Nothing = False) Then

                        If (m_arrItems.Count > 0) Then
                            ' Items here go through ProcessTheItem with bFinalLine False; Nothing
                            ' entries are skipped without using a line number.
                            For Each objProcessItem In m_arrItems

                                If (objProcessItem Is Nothing = False) Then ProcessTheItem(objProcessItem, iLineNo, fs, bSendTransactions, objRenvaDexSendFile, False)

                            Next
                        End If

                    End If

                    If (m_arrAllItems Is Nothing = False) Then

                        If (m_arrAllItems.Count > 0) Then
                            ' The second list is written after the first and passes bFinalLine
                            ' True.
                            For Each objProcessItem In m_arrAllItems

                                If (objProcessItem Is Nothing = False) Then ProcessTheItem(objProcessItem, iLineNo, fs, bSendTransactions, objRenvaDexSendFile, True)

                            Next
                        End If

                    End If

                    Dim szMessage As String = String.Empty
                    ' A close failure is reported with the message returned by CloseStreamWriter.
                    If (cUtilities.CloseStreamWriter(fs, szMessage) = False) Then
                        ShowError("Record Sales Error", "Failed To Write To File: " & szDestination & vbCrLf & "Error: " & szMessage)
                    End If

                    ' Renaming to .jnl happens only after all lines are written and the file is
                    ' closed, so a .jnl file in the handheld folder always has its full contents.
                    If (m_iSendSalesToTerminal > 0) Then

                        cUtilities.MoveFileEx(szDestination & "." & szFileExt, szDestination & ".jnl")

                    End If

                Else

                    ShowError("Record Sales Error", "Failed To Open File: " & szDestination)

                End If

                ' Closed only if some line caused ProcessTheItem to open it.
                If (objRenvaDexSendFile Is Nothing = False) Then
                    objRenvaDexSendFile.CloseFile()
                End If

                'moved to locked thread only when complete. Avoids problems with multiple threads accessing arraylist
                If (m_arrItems Is Nothing = False) Then
                    ' The lists are cleared only here, inside the lock. If an exception is thrown
                    ' earlier in the Try block, this is skipped and the items stay queued on the
                    ' instance.
                    m_arrItems.Clear()
                End If
                If (m_arrAllItems Is Nothing = False) Then
                    m_arrAllItems.Clear()
                End If

                ' Removes whatever is left under the temporary .{d} name after the rename.
                If (szFileExt = "{d}") Then cUtilities.DeleteFile(szDestination & "." & szFileExt)

            Catch ex As Exception

            End Try

            ' Lowered after the Try block, so an exception that was swallowed still restores the
            ' count.
            m_iProcessThreadCount -= 1

        End SyncLock

        ' For final calls, logs the count seen after this thread's decrement.
        If (m_bFinal) Then
            cLog.Log(m_szAppPath, cLog.eLogType.eProcessJnlItemsThread, "Out ProcessItemsThread Count = " & m_iProcessThreadCount)
        End If

        'now remove marker file
        cUtilities.DeleteFile(szMarkerFile)

    End Sub

#End Region

    ''' <summary>
    ''' Writes every line synchronously inside the writer lock as manual entries sharing one
    ''' transaction key. With bSendToRenvaDexOnly, TempJournal.txt is deleted and not rewritten, and
    ''' only the send copy is written. If the send option is also off, nothing is written.
    ''' </summary>
    Public Shared Sub AddJournalEntryArray(ByVal szAppPath As String, ByVal arrLines As ArrayList, ByVal eType As cTransaction.eManualJournalTypes, _
                                            ByVal objThisEcr As cECRRec, ByVal objClerk As cClerkRec, ByVal bSendToRenvaDexOnly As Boolean, _
                                            ByRef objCurrentTrans As cTransaction, ByVal lTransactionNo As Long, ByVal iSessionNo As Integer)

        ' Only a warning; this call then waits on the shared lock.
        If (m_iProcessThreadCount > 0) Then
            cLog.Log(szAppPath, cLog.eLogType.eEposErrors, "Warning #2 In Process For Journal Already")
        End If

        ' Uses the same lock as ProcessItemsThread, so these lines are not interleaved with queued
        ' items being written by a background thread.
        SyncLock m_DBUpdateLock

            m_iProcessThreadCount += 1

            Try

                ' Defaults used when there is no current transaction: bill number, position and
                ' customer count 0 and every flag False.
                Dim lBillNo As Long = 0
                Dim lTransNo As Long = lTransactionNo
                Dim lTransPos As Long = 0
                Dim bTraining As Boolean = False
                Dim bWastage As Boolean = False
                Dim bEngineer As Boolean = False
                Dim iTransCustomerCount As Integer = 0
                Dim szThisIPAddress As String = String.Empty
                If (objThisEcr Is Nothing = False) Then
                    szThisIPAddress = objThisEcr.IPAddress
                End If

                Dim szTransKey As String
                ' A current transaction supplies the key and details for every line. Without one,
                ' a new GUID is shared by all lines of this call.
                If (objCurrentTrans Is Nothing = False) Then
                    szTransKey = objCurrentTrans.TransactionGUID
                    lBillNo = objCurrentTrans.BillNo
                    lTransPos = objCurrentTrans.TransactionPos
                    bTraining = objCurrentTrans.TrainingTrack
                    bWastage = objCurrentTrans.WastageFlags.IsWastage
                    bEngineer = objCurrentTrans.EngineerTrack
                    iTransCustomerCount = objCurrentTrans.Transactions.Count()
                Else
                    Dim objGuid As Guid = Guid.NewGuid()
                    szTransKey = objGuid.ToString()
                End If

                Dim szLine As String = String.Empty

                Dim fs As StreamWriter = Nothing
                Dim iClerkNo As Integer = 0
                Dim iTerminalNo As Integer = 0
                Dim szTeminalName As String = "Terminal"
                Dim dtBusinessDate As Date = Date.Now
                Dim objRenvaDexSend As cSalesFileWriter = Nothing

                If (objClerk Is Nothing = False) Then
                    iClerkNo = objClerk.ClerkID
                Else
                    iClerkNo = 0
                End If

                ' Without a terminal record, lines carry terminal 0, an empty terminal name and
                ' today's date as the business date.
                If (objThisEcr Is Nothing = False) Then
                    iTerminalNo = objThisEcr.EcrNo
                    szTeminalName = objThisEcr.Description
                    dtBusinessDate = objThisEcr.BusinessDate
                Else
                    iTerminalNo = 0
                    szTeminalName = String.Empty
                    dtBusinessDate = Date.Now
                End If

                Dim szSendFile As String = szAppPath & "Journal\"
                Dim bNewJournal As Boolean

                cUtilities.CreateFolder(szSendFile)

                If (bSendToRenvaDexOnly = True) Then
                    szSendFile += "TempJournal.txt"
                    cUtilities.DeleteFile(szSendFile)
                Else
                    szSendFile += "Journal.txt"
                End If

                ' The existence check decides the header only when Journal.txt is written; in
                ' send-only mode the file was just deleted and is never opened.
                If (cUtilities.FileExists(szSendFile) = False) Then
                    bNewJournal = True
                Else
                    bNewJournal = False
                End If

                If (bSendToRenvaDexOnly = False) Then 'to prevent dual storage of these data items
                    fs = cUtilities.OpenStreamWriter(szSendFile, True, False)
                End If

                'open the renvadex file so we can pass these messages on too...
                If (cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.SendTransactionsViaInternet) = True) Then
                    objRenvaDexSend = New cSalesFileWriter(cSalesFileWriter.eNumType.eJournalDataToSend, szAppPath, dtBusinessDate, iTerminalNo, 0, "jnl")
                    objRenvaDexSend.OpenFile()
                End If

                Dim szTempLine As String = String.Empty
                Dim szMessage As String = String.Empty

                If (bSendToRenvaDexOnly = False) Then

                    ' The header holds "0", terminal number, terminal name, the current date and
                    ' the short time, separated by ChrW(31).
                    If (bNewJournal = True) AndAlso (Not fs Is Nothing) Then
                        Try
                            Dim dtNow As Date = Date.Now
                            fs.WriteLine("0" & ChrW(31) & iTerminalNo & ChrW(31) & szTeminalName & _
                                                ChrW(31) & cUtilities.FormatDateString(dtNow, False, "/") & ChrW(31) & dtNow.ToShortTimeString())
                        Catch ex As Exception
                        End Try
                    End If

                End If

                'write the actual details out on one line, no CRLF
                Dim iManager As Integer = 0
                Dim szLineText As String

                Dim iLineNo As Integer = 0
                ' Each string becomes its own manual-entry cTransItem whose Offset holds the entry
                ' type. Track type is none and offset, subtotal and RCount are 0 for every line.
                For Each szLineText In arrLines

                    Dim iEntryType As Integer = eType
                    Dim objItem As New cTransItem

                    objItem.SetEcrDetails(objThisEcr)

                    Dim dtNow As Date = Date.Now
                    ' The date is built from the clock, not the business date, as day/month/year
                    ' with day and month padded to two digits, so day 5 is written as 05.
                    objItem.DateSold = dtNow.Day.ToString.PadLeft(2, "0"c) & "/" & dtNow.Month.ToString.PadLeft(2, "0"c) & "/" & dtNow.Year
                    objItem.TimeSold = dtNow.ToShortTimeString()

                    objItem.EcrSoldItem = iTerminalNo
                    objItem.ClerkSoldItem = iClerkNo
                    objItem.LineType = cTransItem.eLineTypes.eManualJournalEntry

                    objItem.Offset = iEntryType
                    objItem.Description = szLineText

                    szTempLine = objItem.CreateJournalDataLine(szTransKey, lTransNo, lBillNo, cTransaction.eTrackType.eNone, _
                                            0, 0, bTraining, szThisIPAddress, 0, _
                                            lTransPos, bWastage, bEngineer, iTransCustomerCount, False, iLineNo)

                    ' Lines are numbered from 0 in the order of arrLines, and the number advances
                    ' even when a line produces no text.
                    iLineNo += 1

                    If (szTempLine.Length > 0) Then

                        If (bSendToRenvaDexOnly = False) And (Not fs Is Nothing) Then
                            Try
                                fs.WriteLine(szTempLine)
                            Catch ex As Exception
                            End Try
                        End If

                        ' The send copy receives the same text as the journal, line for line.
                        If (objRenvaDexSend Is Nothing = False) Then
                            objRenvaDexSend.WriteLine(szTempLine)
                        End If

                    End If

                Next

                cUtilities.CloseStreamWriter(fs)

                If (objRenvaDexSend Is Nothing = False) Then
                    objRenvaDexSend.CloseFile()
                    objRenvaDexSend = Nothing
                End If

            Catch ex As Exception
            End Try

            ' Lowered after the Try block, so a swallowed exception still restores the count.
            m_iProcessThreadCount -= 1

        End SyncLock

    End Sub

    ''' <summary>
    ''' Builds a single manual-entry line with no transaction and writes it through a throwaway
    ''' cJournalFile instance. The entry type goes into Offset, and the terminal's business date and
    ''' SendSalesToTerminal setting decide the date used and whether the handheld folder is the
    ''' target. The send copy follows the global SendTransactionsViaInternet option.
    ''' </summary>
    Public Shared Sub AddJournalEntry(ByVal szAppPath As String, ByVal szText As String, ByVal eType As cTransaction.eManualJournalTypes, _
                                      ByVal objThisEcr As cECRRec, ByRef objClerk As cClerkRec, ByVal bOnThread As Boolean, ByVal iSalesGroup As Integer, ByVal lTransactionNo As Long, _
                                      ByRef objPosError As cPosError, ByVal lClerkManagerOverride As Long)
        'create a manual line out of thin air and attempt to send it to renvadex

        If (szText Is Nothing = True) Then Return

        Dim objProcess As New cJournalFile
        Dim iClerkNo As Long = 0
        Dim iEntryType As Integer = eType
        Dim iSendSalesToTerm As Integer = 0
        Dim dtBusinessDate As Date = Date.Now

        ' Without a terminal record the current date is used as the business date and the main
        ' journal is the target; ProcessItems then fails on the missing terminal and writes
        ' nothing.
        If (objThisEcr Is Nothing = False) Then
            dtBusinessDate = objThisEcr.BusinessDate
            iSendSalesToTerm = objThisEcr.SendSalesToTerminal
        End If

        If (objClerk Is Nothing = False) Then
            iClerkNo = objClerk.ClerkID
        End If

        Dim objItem As New cTransItem

        objItem.SetEcrDetails(objThisEcr)

        Dim dtNow As Date = Date.Now
        objItem.DateSold = dtNow.Day.ToString.PadLeft(2, "0"c) & "/" & dtNow.Month.ToString.PadLeft(2, "0"c) & "/" & dtNow.Year
        objItem.TimeSold = dtNow.ToShortTimeString()

        objItem.ClerkSoldItem = iClerkNo
        objItem.LineType = cTransItem.eLineTypes.eManualJournalEntry

        objItem.Offset = iEntryType
        objItem.SalesGroup = iSalesGroup
        objItem.ClerkManagerOverride = lClerkManagerOverride
        objItem.Description = szText

        objProcess.AddItem(objItem, dtBusinessDate)

        Dim bJournal As Boolean = False

        ' For a shutdown entry the global option is read only once cGlobalFlags reports it is
        ' initialised; until then no send copy is made.
        If (eType = cTransaction.eManualJournalTypes.eShutDown) Then

            If (cGlobalFlags.OptionsInitalized) Then
                bJournal = cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.SendTransactionsViaInternet)
            End If

        Else
            bJournal = cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.SendTransactionsViaInternet)
        End If

        ' Passing no transaction gives the line a new GUID key. bSalesByTransaction and bFinal are
        ' False, so the early return in ProcessItems never applies. The session number is 0 and
        ' the result is ignored.
        objProcess.ProcessItems(szAppPath, dtBusinessDate, bJournal, Nothing, objThisEcr, False, iSendSalesToTerm, bOnThread, _
                                    lTransactionNo, False, False, objPosError, 0)

    End Sub

    ''' <summary>
    ''' Centres text in 40 columns by padding both sides with iLen / 2 spaces. With Option Strict
    ''' Off that Double is rounded to even when stored in an Integer, so a 5-character line gets 18
    ''' spaces on each side, is 41 long and is cut to 40. A 6-character line gets 17 on each side
    ''' and is exactly 40. A 39-character line is returned as is, and an empty string returns empty.
    ''' </summary>
    Public Shared Function centreLine(ByVal szLine As String) As String

        Dim iLen As Integer
        Dim iPad As Integer
        Dim szPad As String
        Dim szOutline As String

        If szLine.Length > 0 Then
            iLen = 40 - szLine.Length

            If iLen > 1 Then

                iPad = iLen / 2
                szPad = "" : szPad = szPad.PadLeft(iPad, " "c)
                szOutline = szPad & szLine & szPad
                If (szOutline.Length > 40) Then
                    szOutline = Mid(szOutline, 1, 40)
                End If
                Return szOutline

            Else

                Return szLine

            End If
        Else

            Return String.Empty

        End If

    End Function

    ''' <summary>
    ''' With a current transaction, the text goes to that transaction's own AddJournalEntry and
    ''' nothing is written to a file here. Without one, the call falls through to the overload that
    ''' writes the line through a throwaway instance.
    ''' </summary>
    Public Shared Sub AddJournalEntry(ByVal szAppPath As String, ByVal szText As String, ByVal eType As cTransaction.eManualJournalTypes, _
                                      ByVal objThisEcr As cECRRec, ByRef objClerk As cClerkRec, _
                                       ByRef objCurrentTrans As cTransaction, ByVal bOnThread As Boolean, ByVal iSalesGroup As Integer, ByVal lTransactionNo As Long, _
                                       ByRef objPosError As cPosError, ByVal iSessionNo As Integer, ByVal lClerkManagerOverride As Long)
        'create a manual line out of thin air and attempt to send it to renvadex

        If (szText Is Nothing = True) Then Return

        If (objCurrentTrans Is Nothing = False) Then
            objCurrentTrans.AddJournalEntry(szText, eType, objThisEcr, objClerk, iSalesGroup, lClerkManagerOverride)
        Else
            AddJournalEntry(szAppPath, szText, eType, objThisEcr, objClerk, bOnThread, iSalesGroup, lTransactionNo, objPosError, lClerkManagerOverride)
        End If


    End Sub

    ''' <summary>
    ''' Works like the AddJournalEntry overload that writes through a throwaway instance, but takes
    ''' the business date and session number from the caller instead of from the terminal record. It
    ''' sets no manager override.
    ''' </summary>
    Public Shared Sub AddJournalEntryForBusDate(ByVal szAppPath As String, ByVal szText As String, ByVal eType As cTransaction.eManualJournalTypes, _
                                  ByVal objThisEcr As cECRRec, ByVal objClerk As cClerkRec, ByVal bOnThread As Boolean, ByVal iSalesGroup As Integer, ByVal lTransactionNo As Long, _
                                  ByRef objPosError As cPosError, ByVal dtBusDate As Date, ByVal iSessionNo As Integer)
        'create a manual line out of thin air and attempt to send it to renvadex

        If (szText Is Nothing = True) Then Return

        Dim objProcess As New cJournalFile
        Dim iClerkNo As Long = 0
        Dim iEntryType As Integer = eType
        Dim iSendSalesToTerm As Integer = 0

        If (objThisEcr Is Nothing = False) Then
            iSendSalesToTerm = objThisEcr.SendSalesToTerminal
        End If

        If (objClerk Is Nothing = False) Then
            iClerkNo = objClerk.ClerkID
        End If

        Dim objItem As New cTransItem
        objItem.SetEcrDetails(objThisEcr)

        Dim dtNow As Date = Date.Now
        objItem.DateSold = dtNow.Day.ToString.PadLeft(2, "0"c) & "/" & dtNow.Month.ToString.PadLeft(2, "0"c) & "/" & dtNow.Year
        objItem.TimeSold = dtNow.ToShortTimeString()

        objItem.ClerkSoldItem = iClerkNo
        objItem.LineType = cTransItem.eLineTypes.eManualJournalEntry

        objItem.Offset = iEntryType
        objItem.SalesGroup = iSalesGroup
        objItem.Description = szText

        ' The caller's business date is passed on, so a handheld file name and any send file use
        ' that date rather than the terminal's.
        objProcess.AddItem(objItem, dtBusDate)

        Dim bJournal As Boolean = False

        ' As in AddJournalEntry, a shutdown entry reads the global option only after cGlobalFlags
        ' is initialised.
        If (eType = cTransaction.eManualJournalTypes.eShutDown) Then
            If (cGlobalFlags.OptionsInitalized) Then
                bJournal = cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.SendTransactionsViaInternet)
            End If

        Else
            bJournal = cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.SendTransactionsViaInternet)
        End If

        ' Unlike AddJournalEntry, the caller's session number reaches ProcessItems, so any send
        ' file opened by ProcessTheItem carries it.
        objProcess.ProcessItems(szAppPath, dtBusDate, bJournal, Nothing, objThisEcr, False, iSendSalesToTerm, bOnThread, _
                                    lTransactionNo, False, False, objPosError, iSessionNo)

    End Sub

End Class
