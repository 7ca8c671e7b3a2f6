' Writes one output file per OpenFile/CloseFile cycle into a subfolder of the application path
' chosen by the file type. OpenFile builds a unique name and opens a stream under a temporary
' extension. WriteLine and Write send text to that stream and also collect an ASCII copy in a byte
' buffer. CloseFile renames the temporary file to the real extension, or deletes it when nothing
' was written, and CancelFile discards it. Because opening, closing and cancelling all clear the
' buffer, GetByteArray must be called after the writes and before CloseFile or CancelFile. Journal
' ("jnl") files roll over to a new file after 500 lines.
Imports System.IO

Public Class cSalesFileWriter

#Region "Constructors"
    ''' <summary>
    ''' Only stores the settings; no folder or file is touched until OpenFile.
    ''' </summary>
    Public Sub New(ByVal eType As eNumType, _
                   ByVal szAppPath As String, _
                   ByVal dtBusDate As Date, _
                   ByVal iTerminalNo As Integer, _
                   ByVal iSessionNo As Integer, _
                   ByVal szRealExt As String)

        '---------------------------------------------------------------------------------------------------
        'Setup Folder
        m_szAppPath = szAppPath
        m_dtBusDate = dtBusDate
        m_iTerminalNo = iTerminalNo
        m_iSessionNo = iSessionNo
        ' Data is always written under this temporary extension; only CloseFile gives the file its
        ' real extension.
        m_szTempFileExt = "{d}"
        m_szRealFileExt = szRealExt
        m_iLinesWritten = 0
        m_eType = eType

        cUtilities.CheckForLastSlash(m_szAppPath)
    End Sub
#End Region

    'Private Variables
    Private m_szAppPath As String = String.Empty
    Private m_dtBusDate As Date
    Private m_iTerminalNo As Integer
    Private m_iSessionNo As Integer
    Private m_szTempFileExt As String = String.Empty
    Private m_szRealFileExt As String = String.Empty
    Private m_szFileName As String = String.Empty
    Private m_objStreamWriter As StreamWriter = Nothing
    Private m_iLinesWritten As Integer = 0
    Private m_szLastError As String = String.Empty
    Private m_szFileNameUsed As String = String.Empty
    Private m_szFileNameNoExt As String = String.Empty
    Private m_eType As eNumType = eNumType.eUnknown

    ''' <summary>
    ''' ASCII copy of everything written since the last OpenFile, returned by GetByteArray;
    ''' OpenFile, CloseFile and CancelFile reset it to Nothing.
    ''' </summary>
    Private m_arrBytes() As Byte
    Private m_bIncludeCRLFInByteStream As Boolean

    ''' <summary>
    ''' Affects only the byte buffer: when True, each call appends CR LF after the text there, even
    ''' for Write, while the file content is unchanged.
    ''' </summary>
    Public Property IncludeCRLFInByteStream As Boolean
        Get
            Return m_bIncludeCRLFInByteStream
        End Get
        Set(value As Boolean)
            m_bIncludeCRLFInByteStream = value
        End Set
    End Property

    ''' <summary>
    ''' Set only when OpenFile fails, and cleared at the start of every OpenFile.
    ''' </summary>
    Public ReadOnly Property LastError() As String
        Get
            If m_szLastError Is Nothing Then
                Return String.Empty
            Else
                Return m_szLastError
            End If
        End Get
    End Property

    ''' <summary>
    ''' Add an arrary to another and create a new array
    ''' </summary>
    ''' <param name="arrToAdd"></param>
    ''' <remarks></remarks>
    Private Sub AddToArray(ByVal arrToAdd() As Byte, ByRef arrMain() As Byte)
        ' Grows arrMain in place so it holds arrToAdd after its existing bytes: with 5 bytes held
        ' and 3 to add, arrMain is resized to indices 0 to 7 and the new bytes are copied from
        ' index 5. When arrMain is Nothing the start index stays at its default of 0, and a
        ' Nothing arrToAdd changes nothing.
        Dim lngStartIndex As Long

        If arrToAdd IsNot Nothing Then
            If arrMain IsNot Nothing Then
                lngStartIndex = arrMain.Length
                ReDim Preserve arrMain(0 To (lngStartIndex + arrToAdd.Length - 1))
            Else
                ReDim arrMain(0 To arrToAdd.Length - 1)
            End If

            Array.Copy(arrToAdd, 0, arrMain, lngStartIndex, arrToAdd.Length)
        End If
    End Sub

    ''' <summary>
    ''' Write A Line Of Data
    ''' </summary>
    ''' <param name="szLine"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WriteLine(ByVal szLine As String) As Boolean
        ' Returns True only when the stream write succeeds; a Nothing line or a writer that is not
        ' open returns False and records nothing.
        Dim bReturn As Boolean = False
        Dim ubytes() As Byte

        If szLine IsNot Nothing AndAlso m_objStreamWriter IsNot Nothing Then
            Try
                m_objStreamWriter.WriteLine(szLine)
                ' The counter decides both the 500-line journal roll and whether CloseFile
                ' publishes or deletes the file.
                m_iLinesWritten += 1
                bReturn = True
            Catch ex As Exception
                'Just Eat The Exception...
            End Try

            If m_szRealFileExt.ToLower = "jnl" Then
                ' For journal files the 501st line triggers the roll: that line stays in the
                ' closed, renamed file and a new file with a fresh name is opened. Reopening
                ' clears the byte buffer, so afterwards the buffer holds only this line onward.
                If m_iLinesWritten > 500 Then
                    CloseFile()
                    OpenFile()
                End If
            End If

            ' Encoding.ASCII replaces characters outside the ASCII range with '?', so for such
            ' characters the byte copy can differ from the file text.
            Dim enc As System.Text.Encoding = System.Text.Encoding.ASCII

            If IncludeCRLFInByteStream Then
                ubytes = enc.GetBytes(szLine & ControlChars.CrLf)
            Else
                ubytes = enc.GetBytes(szLine)
            End If

            ' Bytes are appended whenever the writer is open, whether or not the stream write
            ' above succeeded.
            AddToArray(ubytes, m_arrBytes)
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Write A Line Of Data
    ''' </summary>
    ''' <param name="szLine"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Write(ByVal szLine As String) As Boolean
        ' Same as WriteLine except that no line break goes to the file; each call still counts as
        ' one line for the journal roll and the empty-file check.
        Dim ubytes() As Byte
        Dim bReturn As Boolean = False

        If szLine IsNot Nothing AndAlso m_objStreamWriter IsNot Nothing Then
            Try
                m_objStreamWriter.Write(szLine)
                m_iLinesWritten += 1
                bReturn = True
            Catch ex As Exception
                'Just Eat The Exception...
            End Try

            If m_szRealFileExt.ToLower = "jnl" Then
                If m_iLinesWritten > 500 Then
                    CloseFile()
                    OpenFile()
                End If
            End If

            Dim enc As System.Text.Encoding = System.Text.Encoding.ASCII

            If IncludeCRLFInByteStream Then
                ubytes = enc.GetBytes(szLine & ControlChars.CrLf)
            Else
                ubytes = enc.GetBytes(szLine)
            End If

            AddToArray(ubytes, m_arrBytes)
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Get The Folder
    ''' </summary>
    ''' <param name="eType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetFolder(ByVal eType As eNumType) As String
        ' Maps the type to a subfolder name; ePosLinkRoot, eUnknown and any unlisted value give an
        ' empty string, which skips folder creation and the trailing backslash, so OpenFile writes
        ' straight into the application path.
        Dim szReturn As String = String.Empty

        Select Case eType
            Case eNumType.eSalesDataToSend
                szReturn = "SalesDataToSend"

            Case eNumType.eReportFilesToSend
                szReturn = "ReportDataToSend"

            Case eNumType.eJournalDataToSend
                szReturn = "JournalDataToSend"

            Case eNumType.eTransactionDataToSend
                szReturn = "TransactionsToSend"

            Case eNumType.eNoneRoomsSales
                szReturn = "NoneRoomsSales"

            Case eNumType.eClerkMessages
                szReturn = "ClerkMessagesToSend"

            Case eNumType.eFailedWebVoucherRedeem
                szReturn = "FailedWebVouchers"

            Case eNumType.eLoyaltyDataToSend
                szReturn = "LoyaltyDataToSend"

            Case eNumType.eCashLessTransaction
                szReturn = "CashLessDataToSend"

            Case eNumType.eLiveStore
                szReturn = "LiveStore"

            Case eNumType.ePLUEnabledStatus
                szReturn = "PLUEnabledDataToSend"

            Case eNumType.eWebOrderStatus
                szReturn = "WebOrderStatusToSend"

            Case eNumType.eAtreemoToSend
                szReturn = "AtreemoToSend"

            Case eNumType.ePlaytechNeonToSend
                szReturn = "PlaytechNeonToSend"

            Case eNumType.eThankQToSend
                szReturn = "ThankQToSend"

            Case eNumType.eEagleEyeRewards
                szReturn = "EagleEyeRewardsToSend"

            Case eNumType.ePlayLinkBookingUpdate
                szReturn = "PlayLinkUpdates"

            Case eNumType.eFailedTrackComms
                szReturn = "FailedTrackComms"

            Case eNumType.ePosLinkRoot
                szReturn = String.Empty

            Case eNumType.eHandHeldSalesToSend
                szReturn = "HandHeldSalesToSend"
        End Select

        Return szReturn
    End Function

    ''' <summary>
    ''' Open The FIle Writer
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function OpenFile() As Boolean
        ' Makes up to 10 attempts, 200 ms apart, each with a fresh name, and stops at the first
        ' one whose temporary and real names are both unused and whose writer opens.
        Dim bReturn As Boolean
        Dim szFolder As String
        Dim iFileNumber As Integer

        'Reset Variables
        m_arrBytes = Nothing
        m_szFileName = String.Empty
        m_szFileNameUsed = String.Empty
        m_iLinesWritten = 0
        m_szLastError = String.Empty

        'Setup Folder
        cUtilities.CheckForLastSlash(m_szAppPath)

        'Build The Folder
        szFolder = GetFolder(m_eType)
        If szFolder.Length > 0 Then
            'Create Folder If Not Exists..
            If Not cUtilities.DirectoryExists(m_szAppPath & szFolder) Then
                cUtilities.CreateFolder(m_szAppPath & szFolder)
            End If

            'Add Trailing Slash...
            szFolder = szFolder & "\"
        End If

        'Open The File
        For iFileNumber = 1 To 10
            'Build Up FileName
            m_szFileName = String.Empty
            ' Name layout: 4-digit year, 2-digit month and day, 3-digit terminal and session
            ' numbers, a new GUID between hyphens, then the current hour, minute and second;
            ' terminal 7 and session 12, for example, give "007012".
            m_szFileName &= m_dtBusDate.Year.ToString.PadLeft(4, "0")
            m_szFileName &= m_dtBusDate.Month.ToString.PadLeft(2, "0")
            m_szFileName &= m_dtBusDate.Day.ToString.PadLeft(2, "0")
            m_szFileName &= m_iTerminalNo.ToString.PadLeft(3, "0")
            m_szFileName &= m_iSessionNo.ToString.PadLeft(3, "0")
            '07/09/2018 Include Guid as part of filename
            m_szFileName &= "-" & Guid.NewGuid.ToString & "-"


            Dim dtNow As Date = Date.Now
            m_szFileName &= dtNow.Hour.ToString.PadLeft(2, "0")
            m_szFileName &= dtNow.Minute.ToString.PadLeft(2, "0")
            m_szFileName &= dtNow.Second.ToString.PadLeft(2, "0")

            ' After a failed loop this keeps the last name tried, which the error message reports.
            m_szFileNameNoExt = m_szAppPath & szFolder & m_szFileName
            'See If File Already Exists... If so, keep trying until we hit a file we can write to...
            If Not cUtilities.FileExists(m_szFileNameNoExt & "." & m_szTempFileExt) Then
                If Not cUtilities.FileExists(m_szFileNameNoExt & "." & m_szRealFileExt) Then
                    m_objStreamWriter = cUtilities.OpenStreamWriter(m_szFileNameNoExt & "." & m_szTempFileExt, False, False)

                    If m_objStreamWriter IsNot Nothing Then
                        bReturn = True
                        Exit For
                    End If
                End If
            End If

            'Give It A 200 MS Break
            System.Threading.Thread.Sleep(200)
        Next

        'If We Failed.... 
        If Not bReturn Then
            m_szLastError = "Failed To Open File: " & m_szFileNameNoExt
            cLog.Log(m_szAppPath, cLog.eLogType.eEposErrors, "Failed To Open File: " & m_szFileNameNoExt)
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Get Byte Array
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetByteArray() As Byte()
        ' Returns the buffer itself, or Nothing when nothing has been written since the last open,
        ' close or cancel.
        Return m_arrBytes
    End Function

    ''' <summary>
    ''' Get The Real File Name Used
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property RealFileName() As String
        Get
            ' File name without folder plus the real extension; it is known as soon as OpenFile
            ' succeeds, before CloseFile has renamed anything.
            Return Path.GetFileName(m_szFileNameNoExt) & "." & m_szRealFileExt
        End Get
    End Property

    ''' <summary>
    ''' Close The Writer
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CloseFile() As Boolean
        ' Returns False when no writer is open or the rename fails; an empty file is deleted and
        ' still counts as success, leaving FileNameUsed empty.
        Dim bReturn As Boolean

        bReturn = False

        'Reset Variables
        m_arrBytes = Nothing

        'Close The File
        If m_objStreamWriter IsNot Nothing Then
            cUtilities.CloseStreamWriter(m_objStreamWriter)

            If m_iLinesWritten > 0 Then
                ' FileNameUsed gets the full real path only when MoveFileEx reports that the
                ' rename worked.
                If cUtilities.MoveFileEx(m_szFileNameNoExt & "." & m_szTempFileExt, m_szFileNameNoExt & "." & m_szRealFileExt) Then
                    m_szFileNameUsed = m_szFileNameNoExt & "." & m_szRealFileExt
                    bReturn = True
                End If
            Else
                'Empty File
                cUtilities.DeleteFile(m_szFileNameNoExt & "." & m_szTempFileExt)
                bReturn = True
            End If
        End If

        'Reset Lines Written
        m_iLinesWritten = 0
        ' After a successful rename the temporary name no longer exists. After a failed rename
        ' the unrenamed file is kept so the written data is not lost.
        If bReturn Then
            cUtilities.DeleteFile(m_szFileNameNoExt & "." & m_szTempFileExt)
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Closes the writer and deletes the temporary file without renaming it, so no real file
    ''' appears and FileNameUsed is not set.
    ''' </summary>
    Public Sub CancelFile()
        'Reset Variables
        m_arrBytes = Nothing

        'Close The File
        If m_objStreamWriter IsNot Nothing Then
            cUtilities.CloseStreamWriter(m_objStreamWriter)
        End If

        'Reset Lines Written
        m_iLinesWritten = 0
        cUtilities.DeleteFile(m_szFileNameNoExt & "." & m_szTempFileExt)
    End Sub

    ''' <summary>
    ''' The File Name Used...
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FileNameUsed() As String
        Get
            ' Full path of the renamed file after a successful CloseFile with data; OpenFile
            ' clears it, including the reopen done by a journal roll.
            Return m_szFileNameUsed
        End Get
    End Property

#Region "Sales File Type enum"
    ''' <summary>
    ''' Selects the output subfolder through GetFolder; the values are explicit and 12 is not used.
    ''' </summary>
    Public Enum eNumType As Integer
        eUnknown = 0
        eSalesDataToSend = 1
        ePosLinkRoot = 2
        eLoyaltyDataToSend = 3
        eHandHeldSalesToSend = 4
        eFailedTrackComms = 5
        eClerkMessages = 6
        eFailedWebVoucherRedeem = 7
        ePlayLinkBookingUpdate = 8
        eTransactionDataToSend = 9
        eNoneRoomsSales = 10
        eJournalDataToSend = 11
        eReportFilesToSend = 13
        eCashLessTransaction = 14
        eLiveStore = 15
        ePLUEnabledStatus = 16
        eWebOrderStatus = 17
        eAtreemoToSend = 18
        ePlaytechNeonToSend = 19
        eThankQToSend = 20
        eEagleEyeRewards = 21
    End Enum
#End Region

End Class
