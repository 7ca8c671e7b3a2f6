' Maps the TrackingMaster table. Each row describes one saved track (tab, table, clerk or other)
' with its owning ECR, times, totals and flags, and its TrackFileName names a .Bin file in the
' TrackMaster or TrackMasterBackup folder under the application path. The constructor builds
' shared field and index definitions once. The finders then combine the IsBackup, LocalTrack,
' Training and SaleSuspend flags into WHERE clauses for the inherited Find, Open and Execute
' calls, which keeps live master, local and backup rows apart. Finders leave the recordset on
' their result, so callers read the fields or loop with EOF and MoveNext, then Close. Delete
' methods remove rows and, through DeleteTracksFromArray, the matching files. ReplyString and the
' shared Send methods turn rows into delimited lines written to PosLink command files.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.Collections
Imports System.Runtime.InteropServices
Imports System.IO.Ports
Imports System.IO

Public Class cTrackingMaster
    Inherits cRecordset
    ''' <summary>
    ''' Field separator for every reply line built in this class. It is the ASCII unit separator,
    ''' character code 31, not the tab character its name suggests.
    ''' </summary>
    Private Const TAB As Char = ChrW(31)
    ''' <summary>
    ''' Shared by all instances. The first constructor call fills it, and FieldInfo hands the same
    ''' list to every instance.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection ' collection of db table fields 
    Private Shared m_CollProgramInfo As cCollection
    ''' <summary>
    ''' Built once by the constructor. Index 1 covers Offset, TrackType and the backup, suspend and
    ''' training flags. Index 2 covers TrackFileName with IsBackup, which are the columns
    ''' FindBackupTrack and the file-name finders filter on.
    ''' </summary>
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' Selects which rows DeleteTrack(cTransaction, ...) matches: eLocal selects LocalTrack = 1 and
    ''' eMaster selects LocalTrack = 0. With eNone no filter text is built, so the WHERE clause is
    ''' left empty.
    ''' </summary>
    Enum eNumTrackingType
        eNone = 0
        eLocal
        eMaster
    End Enum

    ''' <summary>
    ''' Overridden so that the cRecordset base reads this table's index list from the shared
    ''' collection.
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
    ''' Every instance binds to the TrackingMaster table. The Is Nothing checks mean only the first
    ''' instance builds the shared field and index lists, and every later instance reuses them.
    ''' </summary>
    Public Sub New()
        Me.TableName = "TrackingMaster"
        If m_FieldInfo Is Nothing Then

            m_FieldInfo = New cCollection
            ' Field order here does not set the order of either reply line. ReplyString and
            ' BackOfficeReplyString name each field explicitly, so adding a field here changes
            ' neither layout.
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6)
            AddField("Offset", cFieldInfo.enumdbFieldType.NumericField, 0, 6)
            AddField("TrackType", cFieldInfo.enumdbFieldType.NumericField, 0, 6)
            AddField("TrackFileName", cFieldInfo.enumdbFieldType.StringField, 0, 40)
            AddField("OnEcr", cFieldInfo.enumdbFieldType.NumericField, 0, 6)
            AddField("TimeCreated", cFieldInfo.enumdbFieldType.DateTime, 0, 6)
            AddField("TimeLastStored", cFieldInfo.enumdbFieldType.DateTime, 0, 6)
            AddField("TimeBillPrinted", cFieldInfo.enumdbFieldType.DateTime, 0, 6)

            AddField("SubTotal", cFieldInfo.enumdbFieldType.NumericField, 2, 10)
            AddField("IsBackup", cFieldInfo.enumdbFieldType.BitField, 0, 1)
            AddField("Location", cFieldInfo.enumdbFieldType.NumericField, 0, 10)
            AddField("Covers", cFieldInfo.enumdbFieldType.NumericField, 0, 10)
            AddField("BillNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10)
            AddField("SaleSuspend", cFieldInfo.enumdbFieldType.BitField, 0, 1)
            AddField("Training", cFieldInfo.enumdbFieldType.BitField, 0, 1)
            AddField("ClerkLastUsed", cFieldInfo.enumdbFieldType.NumericField, 0, 10)
            AddField("ItemCount", cFieldInfo.enumdbFieldType.NumericField, 0, 10)
            AddField("TrackDesc", cFieldInfo.enumdbFieldType.nVarCharField, 0, 50)
            AddField("SeatsAssigned", cFieldInfo.enumdbFieldType.StringField, 0, 100)
            AddField("ClerkForNextPickup", cFieldInfo.enumdbFieldType.NumericField, 0, 10)
            AddField("LocalTrack", cFieldInfo.enumdbFieldType.BitField, 0, 1)
            AddField("LockedToClerk", cFieldInfo.enumdbFieldType.NumericField, 0, 10)
            AddField("EFTLockedByECR", cFieldInfo.enumdbFieldType.NumericField, 0, 10)
            AddField("Engineer", cFieldInfo.enumdbFieldType.BitField, 0, 1)
            AddField("CourseStatus", cFieldInfo.enumdbFieldType.NumericField, 0, 10)
            AddField("TotalJournalItems", cFieldInfo.enumdbFieldType.NumericField, 0, 10)
            AddField("FailedToStore", cFieldInfo.enumdbFieldType.BitField, 0, 1)
            AddField("LastEcrStored", cFieldInfo.enumdbFieldType.NumericField, 0, 10)
            AddField("FirstClerkSoldItem", cFieldInfo.enumdbFieldType.NumericField, 0, 10) 'Used for latest ECR pickup rules
            AddField("OrderPrintTime", cFieldInfo.enumdbFieldType.DateTime, 0, 6)
            AddField("OrderKPStatus", cFieldInfo.enumdbFieldType.NumericField, 0, 10)
            AddField("ExternalTabID", cFieldInfo.enumdbFieldType.StringField, 0, 40)
            AddField("MediaTotal", cFieldInfo.enumdbFieldType.NumericField, 2, 10)
        End If
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            Dim arrStrings() As String = New String() {"Offset", "TrackType", "IsBackup", "SaleSuspend", "Training"}
            AddIndex(1, arrStrings)
            Dim arr2Strings() As String = New String() {"TrackFileName", "IsBackup"}
            AddIndex(2, arr2Strings)
        End If
    End Sub

    ''' <summary>
    ''' Sets OnEcr, the ECR holding the track, on the live master row (IsBackup = 0, LocalTrack = 0)
    ''' whose TrackFileName is this GUID. Backup and local rows with the same name are not touched.
    ''' Single quotes are doubled, so ab'c is written as 'ab''c' inside the SQL literal.
    ''' </summary>
    Public Function UpDateONEcr(ByVal szTransGUID As String, ByVal iOnEcr As Integer) As Boolean
        Dim bRet As Boolean
        bRet = False
        ' A Nothing or empty GUID returns False without touching the database. Otherwise the
        ' result is whatever Execute reports. The checks are nested so Length is never read on
        ' Nothing.
        If Not szTransGUID Is Nothing Then
            If szTransGUID.Length > 0 Then
                bRet = Execute("UPDATE TrackingMaster Set OnEcr=" & iOnEcr & " Where TrackFileName='" & Replace(szTransGUID, "'", "''") & "' AND IsBackup=0 AND LocalTrack=0", True)
            End If
        End If
        Return bRet
    End Function
    ''' <summary>
    ''' Writes an eOpenTracks line for the transaction's track to a PosLink command file, and only
    ''' while sending transactions via internet is enabled. objThisEcr supplies the ECR number,
    ''' business date and record for the command file and is read without a null check, so it must
    ''' be passed.
    ''' </summary>
    Public Shared Sub SendTrackUpdateMessage(szAppPath As String, objTrans As cTransaction, objThisEcr As cECRRec, iSessionNo As Integer)

        If Not objTrans Is Nothing Then
            If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.SendTransactionsViaInternet) Then
                Dim bSendForCompleteTracks As Boolean
                ' A track already sent once (non-empty TrackFileSent) is always sent again. A
                ' track never sent goes out only when OpenTracksSentRealTime is set. For example,
                ' an empty TrackFileSent with that option off leaves the flag False and writes
                ' nothing.
                If objTrans.TrackFileSent.Length > 0 Then
                    bSendForCompleteTracks = True
                Else
                    bSendForCompleteTracks = cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.OpenTracksSentRealTime)
                End If
                If bSendForCompleteTracks Then
                    cLog.Log(szAppPath, cLog.eLogType.eSendTrackMsg, "Sending SendTrackUpdateMessage For " & objTrans.TrackDescription & " " & objTrans.TrackFileSent)
                    ' Close is called after the If on both paths, including when Open returned
                    ' False.
                    Dim CmdFile As New cPosLinkCommandFile(szAppPath, objThisEcr.EcrNo, objThisEcr.BusinessDate, cPosLinkCommandFile.eNumPosLinkCommands.eOpenTracks, objThisEcr, iSessionNo)
                    If CmdFile.Open Then
                        Dim rec As New cTrackMasterRec()
                        rec.InitFromTrans(objTrans, objThisEcr.EcrNo)
                        ' Only a record that reports ValidOpenTrack adds a line. Otherwise the
                        ' opened file is closed with nothing written to it.
                        If rec.ValidOpenTrack Then
                            Dim szNetReply2 As String
                            ' TrackFileSent is set to the GUID before the line is built. Later
                            ' calls for the same transaction then take the already-sent branch,
                            ' and the transaction overload of SendTrackCompleteMessage will send
                            ' the delete line.
                            objTrans.TrackFileSent = objTrans.TransactionGUID
                            ' bSendForCompleteTracks is always True at this point, because this
                            ' block runs only when it is.
                            szNetReply2 = rec.RenvaDexReplyString(objThisEcr.EcrNo, objTrans.FirstBusinessDate, bSendForCompleteTracks)
                            CmdFile.AddLine(szNetReply2)
                        End If
                    Else
                        cLog.Log(szAppPath, cLog.eLogType.eSendTrackMsg, "Error Failed to SendTrackUpdateMessage For SendTrackCompleteMessage")
                    End If
                    CmdFile.Close()
                    CmdFile = Nothing
                End If
            End If
        Else
            cLog.Log(szAppPath, cLog.eLogType.eSendTrackMsg, "Error No Trans For SendTrackUpdateMessage")
        End If
    End Sub
    ''' <summary>
    ''' Writes an eDeleteOpenTracks line for the transaction, but only if the track was announced
    ''' before, shown by a non-empty TrackFileSent as set in SendTrackUpdateMessage. A track never
    ''' sent produces no command file at all. The line comes from the ReplyString of a
    ''' cTrackMasterRec filled from the transaction and this ECR number.
    ''' </summary>
    Public Shared Sub SendTrackCompleteMessage(szAppPath As String, objTrans As cTransaction, objThisEcr As cECRRec, iSessionNo As Integer)
        If Not objTrans Is Nothing Then
            If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.SendTransactionsViaInternet) Then
                If objTrans.TrackFileSent.Length > 0 Then
                    cLog.Log(szAppPath, cLog.eLogType.eSendTrackMsg, "Sending Track Complete Message For " & objTrans.TrackDescription & " " & objTrans.TrackFileSent)
                    Dim CmdFile As New cPosLinkCommandFile(szAppPath, objThisEcr.EcrNo, objThisEcr.BusinessDate, cPosLinkCommandFile.eNumPosLinkCommands.eDeleteOpenTracks, objThisEcr, iSessionNo)
                    ' Close runs after this If whether Open succeeded or not, as in
                    ' SendTrackUpdateMessage.
                    If CmdFile.Open Then
                        Dim rec As New cTrackMasterRec()
                        rec.InitFromTrans(objTrans, objThisEcr.EcrNo)
                        Dim szNetReply As String
                        szNetReply = rec.ReplyString(objThisEcr.EcrNo)
                        szNetReply = szNetReply.Replace(vbLf, "") 'Make a single line message
                        CmdFile.AddLine(szNetReply)
                    Else
                        cLog.Log(szAppPath, cLog.eLogType.eSendTrackMsg, "Error Failed to Open For SendTrackCompleteMessage")
                    End If
                    CmdFile.Close()
                    CmdFile = Nothing
                End If
            End If
        Else
            cLog.Log(szAppPath, cLog.eLogType.eSendTrackMsg, "Error No Trans For SendTrackCompleteMessage")
        End If
    End Sub

    ''' <summary>
    ''' Overload for a cTrackMasterRec that is already filled, for example by InitFromDatabase. It
    ''' has no TrackFileSent check, so it writes the delete line whenever internet sending is
    ''' enabled.
    ''' </summary>
    Public Shared Sub SendTrackCompleteMessage(szAppPath As String, objTrackRec As cTrackMasterRec, objThisEcr As cECRRec, iSessionNo As Integer)
        If Not objTrackRec Is Nothing Then
            If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.SendTransactionsViaInternet) Then
                cLog.Log(szAppPath, cLog.eLogType.eSendTrackMsg, "Sending Track Complete Message (TrackRec) For " & objTrackRec.TrackDescription & " " & objTrackRec.FileName)
                Dim CmdFile As New cPosLinkCommandFile(szAppPath, objThisEcr.EcrNo, objThisEcr.BusinessDate, cPosLinkCommandFile.eNumPosLinkCommands.eDeleteOpenTracks, objThisEcr, iSessionNo)
                If CmdFile.Open Then
                    Dim szNetReply As String
                    szNetReply = objTrackRec.ReplyString(objThisEcr.EcrNo)
                    szNetReply = szNetReply.Replace(vbLf, "") 'Make a single line message
                    CmdFile.AddLine(szNetReply)
                Else
                    cLog.Log(szAppPath, cLog.eLogType.eSendTrackMsg, "Error (TrackRec) Failed to Open For SendTrackCompleteMessage")
                End If
                CmdFile.Close()
                CmdFile = Nothing
            End If
        Else
            cLog.Log(szAppPath, cLog.eLogType.eSendTrackMsg, "Error (TrackRec) No Trans For SendTrackCompleteMessage")
        End If
    End Sub

    ''' <summary>
    ''' Turns the current row into one delimited line that ends in vbLf. The raw fields come first.
    ''' The four timestamps are also repeated later, each split into day, month, year, hour, minute
    ''' and second. iThisEcr is placed right after LocalTrack, so that position holds the caller's
    ''' ECR number rather than a stored column. Fields carry no names in the line, so moving one
    ''' shifts the meaning of every later position.
    ''' </summary>
    Public Function ReplyString(ByVal iThisEcr As Integer) As String
        Dim szNetReply As String
        ' Starts empty and only serves as the prefix of the returned string.
        szNetReply = String.Empty

        Dim dtgetTimeCreated As DateTime
        Dim dtgetTimeLastStored As DateTime
        Dim dtgetTimeBillPrinted As DateTime
        Dim dtgetOrderPrintTime As DateTime
        ' The timestamps are read into locals once so each part can be taken from them. For
        ' example, a TimeCreated at hour 14, minute 5, second 9 adds 14, 5 and 9 as three separate
        ' fields, with no zero padding.
        dtgetTimeCreated = Me.DateValue("TimeCreated")
        dtgetTimeLastStored = Me.DateValue("TimeLastStored")
        dtgetTimeBillPrinted = Me.DateValue("TimeBillPrinted")
        dtgetOrderPrintTime = Me.DateValue("OrderPrintTime")

        ' Dates appear twice. First DateValue is converted to text in the current culture's
        ' format, then the same dates appear again as numeric parts. Booleans come from BoolValue
        ' and MediaTotal from DecimalValue, each in default string form.
        Return szNetReply & Me.LongValue("TrackType") & TAB & Me.LongValue("Offset") & TAB & Me.StringValue("TrackFileName") & TAB & Me.LongValue("OnEcr") & TAB & Me.DateValue("TimeCreated") & TAB & Me.DateValue("TimeLastStored") & TAB & Me.DateValue("TimeBillPrinted") & TAB & Me.DoubleValue("SubTotal") & TAB & Me.LongValue("Covers") & TAB & Me.LongValue("BillNo") & TAB & Me.LongValue("Location") & TAB & Me.BoolValue("SaleSuspend") & TAB & Me.BoolValue("Training") & TAB & Me.LongValue("ClerkLastUsed") & TAB & Me.LongValue("ItemCount") & TAB & Me.StringValue("TrackDesc") & TAB & Me.StringValue("SeatsAssigned") & TAB & Me.LongValue("ClerkForNextPickup") & TAB & Me.LongValue("LockedToClerk") & TAB & Me.LongValue("EFTLockedByECR") & TAB & dtgetTimeCreated.Day & TAB & dtgetTimeCreated.Month & TAB & dtgetTimeCreated.Year & TAB & dtgetTimeCreated.Hour & TAB & dtgetTimeCreated.Minute & TAB & dtgetTimeCreated.Second & TAB & dtgetTimeLastStored.Day & TAB & dtgetTimeLastStored.Month & TAB & dtgetTimeLastStored.Year & TAB & dtgetTimeLastStored.Hour & TAB & dtgetTimeLastStored.Minute & TAB & dtgetTimeLastStored.Second & TAB & dtgetTimeBillPrinted.Day & TAB & dtgetTimeBillPrinted.Month & TAB & dtgetTimeBillPrinted.Year & TAB & dtgetTimeBillPrinted.Hour & TAB & dtgetTimeBillPrinted.Minute & TAB & dtgetTimeBillPrinted.Second & TAB & Me.BoolValue("LocalTrack") & TAB & iThisEcr & TAB & Me.BoolValue("Engineer") & TAB & Me.IntValue("CourseStatus") & TAB & Me.LongValue("TotalJournalItems") & TAB & Me.LongValue("LastEcrStored") & TAB & Me.LongValue("FirstClerkSoldItem") & TAB & dtgetOrderPrintTime.Day & TAB & dtgetOrderPrintTime.Month & TAB & dtgetOrderPrintTime.Year & TAB & dtgetOrderPrintTime.Hour & TAB & dtgetOrderPrintTime.Minute & TAB & dtgetOrderPrintTime.Second & TAB & Me.IntValue("OrderKPStatus") & TAB & Me.StringValue("ExternalTabID") & TAB & Me.DecimalValue("MediaTotal") & vbLf
    End Function

    ''' <summary>
    ''' Builds a shorter line that starts with the fixed values 81 and "0". It then lists raw Fields
    ''' values in ReplyString's order from TrackType through LockedToClerk. It has no split date
    ''' parts, no ECR number and no trailing line feed. Values use default string conversion, so
    ''' dates and the SubTotal decimal follow the current culture.
    ''' </summary>
    Public Function BackOfficeReplyString() As String
        Return 81 & TAB & "0" & TAB & Fields("TrackType") & TAB & Fields("Offset") & TAB & Fields("TrackFileName") & TAB & Fields("OnEcr") & TAB & Fields("TimeCreated") & TAB & Fields("TimeLastStored") & TAB & Fields("TimeBillPrinted") & TAB & Fields("SubTotal") & TAB & Fields("Covers") & TAB & Fields("BillNo") & TAB & Fields("Location") & TAB & Fields("SaleSuspend") & TAB & Fields("Training") & TAB & Fields("ClerkLastUsed") & TAB & Fields("ItemCount") & TAB & Fields("TrackDesc") & TAB & Fields("SeatsAssigned") & TAB & Fields("ClerkForNextPickup") & TAB & Fields("LockedToClerk")
    End Function

    ''' <summary>
    ''' Does nothing, so a cache refresh requested by the base class has no effect for this table.
    ''' </summary>
    Public Overrides Sub UpdateCache()

    End Sub
    ''' <summary>
    ''' Result of MakeBackupTracksLive. m_bError and m_szError are set only when the live rows could
    ''' not be deleted. m_arrTracks gets one cTrackMasterRec for each backup row that was promoted.
    ''' </summary>
    Class cMakeBackupTracksLiveResult
        Public m_bError As Boolean
        Public m_szError As String
        Public m_arrTracks As Collections.ArrayList
        Public Sub New()
            m_szError = String.Empty
            ' The list starts empty rather than Nothing, so callers can loop over it even when an
            ' error is reported.
            m_arrTracks = New Collections.ArrayList()
        End Sub
    End Class
    ''' <summary>
    ''' Replaces the live master tracks with their backups. First it deletes every live master row
    ''' (IsBackup = 0, LocalTrack = 0). Then, for each backup master row, it moves the .Bin file
    ''' from TrackMasterBackup to TrackMaster and turns the row into a live row held by no ECR.
    ''' szAppPath must end with a path separator, since folder names are appended to it directly.
    ''' </summary>
    Public Function MakeBackupTracksLive(ByVal szAppPath As String) As cTrackingMaster.cMakeBackupTracksLiveResult
        Dim objRet As New cTrackingMaster.cMakeBackupTracksLiveResult
        Dim bOK As Boolean
        ' DeleteALL removes rows only; no files are touched here. If it fails, no backup is
        ' promoted and the result carries the error text.
        bOK = Me.DeleteALL("IsBackup = 0 AND LocalTrack = 0")
        If bOK Then
            If Me.Find("IsBackup = 1 AND LocalTrack = 0", False) Then
                While Not Me.EOF
                    ' rec is filled from the row before Edit changes its flags.
                    Dim rec As New cTrackMasterRec
                    rec.InitFromDatabase(Me)
                    Dim szBackupTrack, szNewTrackFile As String

                    ' For example, with TrackFileName G the file moves from
                    ' TrackMasterBackup\G.Bin to TrackMaster\G.Bin under szAppPath.
                    szBackupTrack = szAppPath & "TrackMasterBackup\" & Me.StringValue("TrackFileName") & ".Bin"
                    szNewTrackFile = szAppPath & "TrackMaster\" & Me.StringValue("TrackFileName") & ".Bin"
                    ' If the backup file is missing, or MoveFileEx fails, the row stays a backup
                    ' and is not added to the result.
                    If File.Exists(szBackupTrack) Then
                        If cUtilities.MoveFileEx(szBackupTrack, szNewTrackFile) Then
                            Me.Edit()
                            ' The row becomes a live master track, and OnEcr 0 marks it as held by
                            ' no ECR.
                            Me.Fields("IsBackup") = False
                            Me.Fields("LocalTrack") = False
                            Me.Fields("OnEcr") = 0
                            Me.IgnoreUpdateCache = True
                            ' Only rows whose Update succeeds are returned, so the list can be
                            ' shorter than the number of backups found.
                            If Me.Update Then
                                objRet.m_arrTracks.Add(rec)
                            End If
                        End If
                    End If

                    ' MoveNext runs for every row, including the skipped ones, so the loop always
                    ' reaches EOF.
                    Me.MoveNext()
                End While
            End If
        Else
            objRet.m_bError = True
            objRet.m_szError = "Failed To Delete Live Tracks"
        End If
        ' The recordset is closed on both the success path and the error path before the result is
        ' returned.
        Me.Close()
        Return objRet
    End Function
    ''' <summary>
    ''' Deserializes a track file and writes its backup master row. An existing backup row with the
    ''' same transaction GUID is edited; otherwise a new row is added, so repeated calls for one
    ''' GUID keep a single row. The work is done on a new cTrackingMaster, which leaves this
    ''' instance's open recordset as it was.
    ''' </summary>
    Public Function AddBackupTrack(ByVal szTrackFile As String) As Boolean
        Dim objTrans As cTransaction
        Dim bOK As Boolean
        ' If deserializing gives Nothing, nothing is written and bOK keeps its default of False.
        objTrans = cTransaction.Deserialize(szTrackFile, False, Nothing)
        If Not objTrans Is Nothing Then
            Dim dbTransInfo As New cTrackingMaster
            ' Opened read-write (bReadOnly False) so that Edit can change the row found.
            If dbTransInfo.FindBackupTrack(objTrans.TransactionGUID, False) Then
                dbTransInfo.Edit()
            Else
                dbTransInfo.AddNew()
            End If
            dbTransInfo.Fields("TrackType") = objTrans.TrackType
            dbTransInfo.Fields("Offset") = objTrans.Offset
            dbTransInfo.Fields("TrackFileName") = objTrans.TransactionGUID
            ' Backups are stored as master rows held by no ECR. MakeBackupTracksLive later clears
            ' IsBackup on them.
            dbTransInfo.Fields("OnEcr") = 0
            dbTransInfo.Fields("IsBackup") = True
            dbTransInfo.Fields("LocalTrack") = False
            dbTransInfo.Fields("SubTotal") = objTrans.TotalToPay(True)
            dbTransInfo.Fields("Location") = objTrans.Location
            dbTransInfo.Fields("Covers") = objTrans.Covers(True)
            dbTransInfo.Fields("BillNo") = objTrans.BillNo
            dbTransInfo.Fields("SaleSuspend") = objTrans.SuspendedSale
            dbTransInfo.Fields("Training") = objTrans.TrainingTrack
            dbTransInfo.Fields("ClerkLastUsed") = objTrans.LastStoredClerk

            dbTransInfo.Fields("ItemCount") = objTrans.PluCount(True, True)
            dbTransInfo.Fields("TrackDesc") = objTrans.TrackName
            dbTransInfo.Fields("ClerkForNextPickup") = objTrans.ClerkForNextPickup
            dbTransInfo.Fields("Engineer") = objTrans.EngineerTrack
            ' A transaction with no course status record stores CourseStatus as 0.
            Dim objCouseRec As cPrintGroupRec
            objCouseRec = objTrans.CourseStatusRec
            If Not objCouseRec Is Nothing Then
                dbTransInfo.Fields("CourseStatus") = objCouseRec.m_lPrintGroupNo
            Else
                dbTransInfo.Fields("CourseStatus") = 0
            End If

            dbTransInfo.Fields("TimeCreated") = objTrans.TimeCreated
            dbTransInfo.Fields("TimeLastStored") = objTrans.LastStoredTime
            dbTransInfo.Fields("TimeBillPrinted") = objTrans.BillPrintTime
            'This is the value we used to leave as the field "ValidOpenTrack" That was the total number
            'of codeitems in the array. Now if this value is sent it must be a number rather than a boolean
            dbTransInfo.Fields("TotalJournalItems") = objTrans.ItemsCount(True)
            dbTransInfo.Fields("LastEcrStored") = objTrans.LastEcrStored
            dbTransInfo.Fields("FirstClerkSoldItem") = objTrans.FirstClerkSoldItem
            ' Only a date with year 1900 or later is written, so values such as DateTime.MinValue
            ' are skipped. An edited row then keeps its earlier OrderPrintTime, and a new row
            ' keeps the column's default.
            If objTrans.PrintOrderToKPDateTime.Year >= 1900 Then
                dbTransInfo.Fields("OrderPrintTime") = objTrans.PrintOrderToKPDateTime
            End If
            dbTransInfo.Fields("OrderKPStatus") = objTrans.OrderKPStatus
            dbTransInfo.Fields("MediaTotal") = objTrans.TotalTendered(True, False)
            dbTransInfo.IgnoreUpdateCache = True
            bOK = dbTransInfo.Update
            ' The temporary recordset is closed whatever Update returned, and bOK carries that
            ' result back.
            dbTransInfo.Close()
        End If
        Return bOK
    End Function
    ''' <summary>
    ''' Label for the current row: Tab, Clerk or Table followed by the offset, and Track for any
    ''' other type. For example, TrackType eTable with Offset 12 gives "Table 12".
    ''' </summary>
    Public ReadOnly Property TrackTypeText() As String
        Get
            Dim szTrackText As String
            szTrackText = String.Empty
            Select Case Me.IntValue("TrackType")
                Case cTransaction.eTrackType.eTab
                    szTrackText = "Tab " & Me.LongValue("Offset")
                Case cTransaction.eTrackType.eClerk
                    szTrackText = "Clerk " & Me.LongValue("Offset")
                Case cTransaction.eTrackType.eTable
                    szTrackText = "Table " & Me.LongValue("Offset")
                Case Else
                    szTrackText = "Track " & Me.LongValue("Offset")
                    'its the central track but we dont need to display that
            End Select
            Return szTrackText
        End Get
    End Property
    ''' <summary>
    ''' Returns the ECR holding the current row, or 0 when no ECR holds it or when iEcrNo itself
    ''' holds it. A non-zero result therefore means some other ECR has it. For example, OnEcr 3
    ''' gives 0 for iEcrNo 3 and gives 3 for iEcrNo 5.
    ''' </summary>
    Public Function TrackInUse(ByVal iEcrNo As Integer, ByVal lClerkForNextPickup As Long) As Integer
        Dim iOnEcr As Integer
        iOnEcr = Me.LongValue("OnEcr")
        If iOnEcr = iEcrNo Then
            iOnEcr = 0
        End If
        Return iOnEcr
    End Function
    ''' <summary>
    ''' Returns the locking clerk only when three things hold: locking is in force
    ''' (lClerkLockedToTrack above 0), the row is locked, and the lock belongs to a clerk other than
    ''' lCurrentClerk. Otherwise it returns 0. For example, LockedToClerk 7 with lClerkLockedToTrack
    ''' 1 gives 7 for lCurrentClerk 4 and gives 0 for lCurrentClerk 7.
    ''' </summary>
    Public Function TrackLockedToClerk(ByVal lCurrentClerk As Long, lClerkLockedToTrack As Long) As Long
        Dim lLockedToClerk As Long
        lLockedToClerk = Me.LongValue("LockedToClerk")
        If lClerkLockedToTrack > 0 AndAlso lLockedToClerk > 0 AndAlso lLockedToClerk <> lCurrentClerk Then
            TrackLockedToClerk = lLockedToClerk
        Else
            TrackLockedToClerk = 0
        End If
    End Function
    ''' <summary>
    ''' Find a track in the trackingtable
    ''' </summary>
    ''' <param name="szTrackFileName"></param>
    ''' <param name="bReadOnly"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FindBackupTrack(ByVal szTrackFileName As String, bReadOnly As Boolean) As Boolean
        ' Matches only backup master rows and returns Find's result. AddBackupTrack relies on a
        ' read-write Find here so that Edit can follow.
        Dim szQuery As String
        szQuery = "TrackFileName='" & Replace(szTrackFileName, "'", "''") & "' AND IsBackup = 1 AND LocalTrack = 0"
        Return Me.Find(szQuery, bReadOnly)
    End Function

    ''' <summary>
    ''' Result shared by the Open-based finders. On an Open failure m_bError is set, m_szError takes
    ''' GetLastError's description, and m_bFound stays False.
    ''' </summary>
    Public Class cFindTrackResult
        Public m_bError As Boolean
        Public m_szError As String
        Public m_bFound As Boolean
        Public Sub New()
            m_szError = String.Empty
        End Sub
    End Class
    ''' <summary>
    ''' Find a track which is the same but just hasnt been stored on the ECR before
    ''' We need this because we need to store the time of the first store and pass the trackid
    ''' to the ECR as that could be different for what we first save in the FesList Cache
    ''' </summary>
    ''' <param name="lLocation"></param>
    ''' <param name="eTrackType"></param>
    ''' <param name="lOffset"></param>
    ''' <param name="bBackup"></param>
    ''' <param name="bSuspendedSale"></param>
    ''' <param name="bReadOnly"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FindTrack(ByVal bLocalMode As Boolean, ByVal lLocation As Long, ByVal eTrackType As cTransaction.eTrackType, ByVal lOffset As Long, ByVal lBillNo As Long, ByVal bBackup As Boolean, ByVal bSuspendedSale As Boolean, ByVal bTraining As Boolean, ByVal bSearchLocationOnly As Boolean, ByVal bReadOnly As Boolean, ByVal lClerkForNextPickup As Long) As cFindTrackResult
        ' Builds the WHERE clause step by step. TrackType is always included. Location is added
        ' only when bSearchLocationOnly is set, the bill only when lBillNo is 0 or more, offset
        ' only above 0, and the pickup clerk only above 0. The backup, suspend, training and local
        ' flags are always added as 0 or 1. For example, eTab, offset 5, bill -1, clerk 0, all
        ' flags False gives the eTab value, Offset = 5 and the four flags = 0.
        Dim objRet As New cFindTrackResult
        Dim szQuery As String
        ' Concatenating an enum with & writes its numeric value, not its name.
        szQuery = "TrackType = " & eTrackType
        If bSearchLocationOnly Then
            szQuery = szQuery & " AND Location = " & lLocation
        End If
        If lBillNo > -1 Then
            szQuery = szQuery & " AND BillNo = " & lBillNo
        End If
        If lOffset > 0 Then
            szQuery = szQuery & " AND Offset = " & lOffset
        End If
        If bBackup Then
            szQuery = szQuery & " AND IsBackup = 1"
        Else
            szQuery = szQuery & " AND IsBackup = 0"
        End If
        If bSuspendedSale Then
            'Add extra filters to find last pickup by the clerk lClerkForNextPickup
            szQuery = szQuery & " AND SaleSuspend = 1"
        Else
            szQuery = szQuery & " AND SaleSuspend = 0"
        End If
        If lClerkForNextPickup > 0 Then
            szQuery = szQuery & " AND ClerkForNextPickup = " & lClerkForNextPickup
        End If
        If bTraining Then
            szQuery = szQuery & " AND Training = 1"
        Else
            szQuery = szQuery & " AND Training = 0"
        End If
        If bLocalMode Then
            szQuery = szQuery & " AND LocalTrack = 1"
        Else
            szQuery = szQuery & " AND LocalTrack = 0"
        End If
        ' Uses a full SELECT through the base Open, so the recordset stays open on every match.
        ' m_bFound only says whether at least one row matched, and the caller reads or edits the
        ' current row.
        If MyBase.Open("Select * from TrackingMaster WHERE " & szQuery, bReadOnly) Then
            If Me.EOF Then
                objRet.m_bFound = False
            Else
                objRet.m_bFound = True
            End If
        Else
            objRet.m_bError = True
            objRet.m_szError = GetLastError.Description
        End If
        Return objRet
    End Function
    ''' <summary>
    ''' Used to find all the backup tracks for a given location
    ''' If the location is -1 then all backup tracks are returned for all locations
    ''' </summary>
    ''' <param name="lLocation"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FindBackupTracks(ByVal lLocation As Long) As cFindTrackResult
        ' Opens backup master rows read-only. Any location of 0 or below, not just -1, returns
        ' backups for all locations.
        Dim objRet As New cFindTrackResult
        Dim szQuery As String
        szQuery = ""
        szQuery = szQuery + "IsBackup = 1 AND LocalTrack = 0"
        If lLocation > 0 Then
            szQuery = szQuery & " AND Location = " & lLocation
        End If
        If MyBase.Open("Select * from TrackingMaster WHERE " & szQuery, True) Then
            If Me.EOF Then
                objRet.m_bFound = False
            Else
                objRet.m_bFound = True
            End If
        Else
            objRet.m_bError = True
            objRet.m_szError = GetLastError.Description
        End If
        Return objRet
    End Function
    ''' <summary>
    ''' The last pickup for a Clerk (As Engineer does not apply this can only be used for tabs/tables)
    ''' </summary>
    ''' <param name="bLocalMode"></param>
    ''' <param name="lLocation"></param>
    ''' <param name="bSuspendedSale"></param>
    ''' <param name="bTraining"></param>
    ''' <param name="bSearchLocationOnly"></param>
    ''' <param name="lClerkForNextPickup"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FindNextPickupForClerkTrack(ByVal bLocalMode As Boolean, ByVal lLocation As Long, ByVal bSuspendedSale As Boolean, ByVal bTraining As Boolean, ByVal bSearchLocationOnly As Boolean, ByVal lClerkForNextPickup As Long) As cFindTrackResult
        ' Finds live tabs or tables reserved for one clerk's next pickup, read-write, with no
        ' offset or bill filter. Unlike FindTrack, the ClerkForNextPickup filter is always added,
        ' even when the clerk is 0. The parentheses keep the TrackType OR inside the AND chain.
        Dim objRet As New cFindTrackResult
        Dim szQuery As String
        szQuery = "IsBackup = 0"
        If bSearchLocationOnly Then
            szQuery = szQuery & " AND Location = " & lLocation
        End If
        'Only need to search fortabs and tables as clerks cannot be processed for pickup
        szQuery = szQuery & " AND (TrackType=" & cTransaction.eTrackType.eTable & " OR TrackType=" & cTransaction.eTrackType.eTab & ")"
        If bSuspendedSale Then
            'Add extra filters to find last pickup by the clerk lClerkForNextPickup
            szQuery = szQuery & " AND SaleSuspend = 1"
        Else
            szQuery = szQuery & " AND SaleSuspend = 0"
        End If
        szQuery = szQuery & " AND ClerkForNextPickup = " & lClerkForNextPickup
        If bTraining Then
            szQuery = szQuery & " AND Training = 1"
        Else
            szQuery = szQuery & " AND Training = 0"
        End If
        If bLocalMode Then
            szQuery = szQuery & " AND LocalTrack = 1"
        Else
            szQuery = szQuery & " AND LocalTrack = 0"
        End If
        If MyBase.Open("Select * from TrackingMaster WHERE " & szQuery, False) Then
            If Me.EOF Then
                objRet.m_bFound = False
            Else
                objRet.m_bFound = True
            End If
        Else
            objRet.m_bError = True
            objRet.m_szError = GetLastError.Description
        End If
        Return objRet
    End Function
    ''' <summary>
    ''' Find all the tracks in the tracking table
    ''' </summary>
    ''' <param name="bBackup"></param>
    ''' <param name="bTraining"></param>
    ''' <param name="bReadOnly"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FindAllTracks(ByVal bBackup As Boolean, ByVal bTraining As Boolean, ByVal bReadOnly As Boolean) As Boolean
        ' Returns rows of every type, local and master, for the chosen backup and training flags.
        ' OrderBy is set before Find, so master rows (LocalTrack 0) sort ahead of local ones, then
        ' rows sort by type and offset.
        Dim szQuery As String
        szQuery = String.Empty
        If bBackup Then
            szQuery = "IsBackup = 1"
        Else
            szQuery = "IsBackup = 0"
        End If
        If bTraining Then
            szQuery = szQuery & " AND Training = 1"
        Else
            szQuery = szQuery & " AND Training = 0"
        End If
        MyBase.OrderBy = "LocalTrack,TrackType,Offset"
        Return Me.Find(szQuery, bReadOnly)
    End Function

    ''' <summary>
    ''' Delete all the backup tracks
    ''' </summary>
    Public Function DeleteBackupTracks(ByVal szAppPath As String) As Boolean
        ' Deletes every backup row, local or master. Only when that succeeds are the .Bin files
        ' removed from TrackMasterBackup. If the delete fails, the files stay and False is
        ' returned.
        Dim bOk As Boolean
        If MyBase.Execute("DELETE FROM " & Me.TableName & " WHERE IsBackup = 1", True) Then
            cUtilities.DeleteFilesFromFolder(szAppPath & "TrackMasterBackup", "*.Bin", 0)
            bOk = True
        Else
            bOk = False
        End If
        Return bOk
    End Function

    ''' <summary>
    ''' Selects live master rows of every type, training included.
    ''' </summary>
    Public Function FindAllMasterTracks(ByVal bReadOnly As Boolean) As Boolean
        Dim szQuery As String
        szQuery = "IsBackup = 0 AND LocalTrack = 0"
        Return Me.Find(szQuery, bReadOnly)
    End Function

    Public Function FindTrackWithClerkPickup(ByVal bLocalMode As Boolean, ByVal lLocation As Long, ByVal eTrackType As cTransaction.eTrackType, ByVal lOffset As Long, ByVal lBillNo As Long, ByVal bBackup As Boolean, ByVal bSuspendedSale As Boolean, ByVal bTraining As Boolean, ByVal bSearchLocationOnly As Boolean, ByVal bReadOnly As Boolean, ByVal lClerkForNextPickup As Long) As cFindTrackResult
        ' When lClerkForNextPickup is above 0, the clerk's reserved pickup is tried first. If none
        ' is found, the search falls back to the ten-argument FindTrack by type and offset. The
        ' fallback matches any bill, searches live rows only and opens read-write, whatever
        ' lBillNo, bBackup and bReadOnly were. It also runs after an error in the first search,
        ' because m_bFound is then False.
        Dim objRet As New cFindTrackResult
        If lClerkForNextPickup > 0 Then
            objRet = FindNextPickupForClerkTrack(bLocalMode, lLocation, bSuspendedSale, bTraining, bSearchLocationOnly, lClerkForNextPickup)
            If Not objRet.m_bFound Then
                ' Closes the empty first result before the fallback opens a new query on this same
                ' instance.
                Me.Close()
            End If
        End If
        If Not objRet.m_bFound Then
            'Cannot find using nextpickup clerk field
            objRet = FindTrack(bLocalMode, lLocation, eTrackType, lOffset, -1, False, bSuspendedSale, bTraining, bSearchLocationOnly, False)
        End If
        Return objRet
    End Function

    ''' <summary>
    ''' Uses the same filters as the overload that takes lClerkForNextPickup, without the clerk
    ''' filter. FindTrackWithClerkPickup calls this one with lBillNo -1, so any bill number matches.
    ''' </summary>
    Public Function FindTrack(ByVal bLocalMode As Boolean, ByVal lLocation As Long, ByVal eTrackType As cTransaction.eTrackType, ByVal lOffset As Long, ByVal lBillNo As Long, ByVal bBackup As Boolean, ByVal bSuspendedSale As Boolean, ByVal bTraining As Boolean, ByVal bSearchLocationOnly As Boolean, ByVal bReadOnly As Boolean) As cFindTrackResult
        Dim objRet As New cFindTrackResult
        Dim szQuery As String
        szQuery = "TrackType = " & eTrackType
        If bSearchLocationOnly Then
            szQuery = szQuery & " AND Location = " & lLocation
        End If
        If lBillNo > -1 Then
            szQuery = szQuery & " AND BillNo = " & lBillNo
        End If
        If lOffset > 0 Then
            szQuery = szQuery & " AND Offset = " & lOffset
        End If
        If bBackup Then
            szQuery = szQuery & " AND IsBackup = 1"
        Else
            szQuery = szQuery & " AND IsBackup = 0"
        End If
        If bSuspendedSale Then
            szQuery = szQuery & " AND SaleSuspend = 1"
        Else
            szQuery = szQuery & " AND SaleSuspend = 0"
        End If
        If bTraining Then
            szQuery = szQuery & " AND Training = 1"
        Else
            szQuery = szQuery & " AND Training = 0"
        End If
        If bLocalMode Then
            szQuery = szQuery & " AND LocalTrack = 1"
        Else
            szQuery = szQuery & " AND LocalTrack = 0"
        End If
        If MyBase.Open("Select * from TrackingMaster WHERE " & szQuery, bReadOnly) Then
            If Me.EOF Then
                objRet.m_bFound = False
            Else
                objRet.m_bFound = True
            End If
        Else
            objRet.m_bError = True
            objRet.m_szError = GetLastError.Description
        End If
        Return objRet
    End Function
    ''' <summary>
    ''' Find specific track in the database
    ''' </summary>
    ''' <param name="lLocation"></param>
    ''' <param name="eTrackType"></param>
    ''' <param name="lOffset"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FindTrack(ByVal lLocation As Long, ByVal eTrackType As cTransaction.eTrackType, ByVal lOffset As Long, ByVal lBillNo As Long, ByVal bBackup As Boolean, ByVal bReadOnly As Boolean, ByVal bFloatInLocationOnly As Boolean, ByVal bLocalMode As Boolean) As Boolean
        ' Boolean variant that uses Find. Location is filtered only when bFloatInLocationOnly is
        ' set. There is no SaleSuspend or Training filter, so both suspended and training tracks
        ' match.
        Dim szQuery As String
        szQuery = "TrackType = " & eTrackType
        If bFloatInLocationOnly Then
            szQuery = szQuery & " AND Location = " & lLocation
        End If
        If lBillNo > -1 Then
            szQuery = szQuery & " AND BillNo = " & lBillNo
        End If
        If lOffset > 0 Then
            szQuery = szQuery & " AND Offset = " & lOffset
        End If
        If bBackup Then
            szQuery = szQuery & " AND IsBackup = 1"
        Else
            szQuery = szQuery & " AND IsBackup = 0"
        End If
        If bLocalMode Then
            szQuery = szQuery & " AND LocalTrack = 1"
        Else
            szQuery = szQuery & " AND LocalTrack = 0"
        End If
        Return Me.Find(szQuery, bReadOnly)
    End Function


    ''' <summary>
    ''' Total number of Master tracks (must be Live of course)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TrackCount(ByVal bLocalMode As Boolean, ByVal bBackup As Boolean) As Long
        ' Counts rows of every type, training or not, that match the backup and local flags, using
        ' GetRecordCount.
        Dim szQuery As String
        Dim lCount As Long
        szQuery = String.Empty
        If bBackup Then
            szQuery = szQuery & "IsBackup = 1"
        Else
            szQuery = szQuery & "IsBackup = 0"
        End If
        If bLocalMode Then
            szQuery = szQuery & " AND LocalTrack = 1"
        Else
            szQuery = szQuery & " AND LocalTrack = 0"
        End If
        lCount = Me.GetRecordCount(szQuery)
        Return lCount
    End Function
    ''' <summary>
    ''' Find a track depending on whether its one that is a backup of a Master track or whether it is a live track
    ''' </summary>
    ''' <param name="szTrackFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FindTrack(ByVal bLocalMode As Boolean, ByVal szTrackFileName As String, ByVal bBackup As Boolean, ByVal bReadOnly As Boolean) As cFindTrackResult
        ' An empty file name drops the name filter, so the query matches every row with the chosen
        ' flags. For example, name "", bBackup False and bLocalMode True gives IsBackup = 0 AND
        ' LocalTrack = 1. The name is read with Length, so it must not be Nothing.
        Dim szQuery As String
        Dim objRet As cFindTrackResult
        szQuery = String.Empty
        objRet = New cFindTrackResult
        If szTrackFileName.Length > 0 Then
            szQuery = szQuery & "TrackFileName = '" & szTrackFileName.Replace("'", "''") & "'"
        End If
        ' " AND " is added only after a name filter, so the clause never begins with AND.
        If szQuery.Length > 0 Then
            szQuery = szQuery & " AND "
        End If
        If bBackup Then
            szQuery = szQuery & "IsBackup = 1"
        Else
            szQuery = szQuery & "IsBackup = 0"
        End If

        If bLocalMode Then
            szQuery = szQuery & " AND LocalTrack = 1"
        Else
            szQuery = szQuery & " AND LocalTrack = 0"
        End If
        If MyBase.Open("Select * from TrackingMaster WHERE " & szQuery, bReadOnly) Then
            If Me.EOF Then
                objRet.m_bFound = False
            Else
                objRet.m_bFound = True
            End If
        Else
            objRet.m_bError = True
            objRet.m_szError = GetLastError.Description
        End If
        Return objRet
    End Function
    ''' <summary>
    ''' Find a track in the tracking table
    ''' </summary>
    ''' <param name="lLocation"></param>
    ''' <param name="eTrackType"></param>
    ''' <param name="lOffset"></param>
    ''' <param name="lBillNo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FindTrack(ByVal bLocalMode As Boolean, ByVal lLocation As Long, ByVal eTrackType As cTransaction.eTrackType, ByVal lOffset As Long, ByVal lBillNo As Long, ByVal bBackup As Boolean, ByVal bSuspendedSale As Boolean, ByVal bTraining As Boolean, ByVal bReadonly As Boolean) As Boolean
        ' Unlike the other FindTrack overloads, location and offset use -1 to mean no filter, so 0
        ' is matched literally. For example, lOffset 0 adds Offset=0, while here an lLocation of
        ' -1 leaves location out.
        Dim szQuery As String
        szQuery = "TrackType=" & eTrackType
        If lLocation > -1 Then
            szQuery = szQuery & " AND Location=" & lLocation
        End If
        If lBillNo > -1 Then
            szQuery = szQuery & " AND BillNo=" & lBillNo
        End If
        If lOffset > -1 Then
            szQuery = szQuery & " AND Offset=" & lOffset
        End If
        If bBackup Then
            szQuery = szQuery & " AND IsBackup=1"
        Else
            szQuery = szQuery & " AND IsBackup=0"
        End If
        If bSuspendedSale Then
            szQuery = szQuery & " AND SaleSuspend=1"
        Else
            szQuery = szQuery & " AND SaleSuspend=0"
        End If
        If bTraining Then
            szQuery = szQuery & " AND Training=1"
        Else
            szQuery = szQuery & " AND Training=0"
        End If
        If bLocalMode Then
            szQuery = szQuery & " AND LocalTrack=1"
        Else
            szQuery = szQuery & " AND LocalTrack=0"
        End If
        Return Me.Find(szQuery, bReadonly)
    End Function
    ''' <summary>
    ''' Delete all Live Tracking
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DeleteMasterTracks(ByVal szAppPath As String)
        ' Collects every live master row into a cTrackMasterRec first and closes the recordset. It
        ' then deletes the rows by ID and their files through DeleteTracksFromArray, so no delete
        ' runs while this recordset is open.
        Dim arrRecs As New Collections.ArrayList
        cLog.Log(szAppPath, cLog.eLogType.eEposErrors, "In DeleteMasterTracks")
        If Me.Open("Select * From " & TableName & " WHERE LocalTrack=0 AND IsBackup=0", False) Then
            While Not EOF
                Dim rec As New cTrackMasterRec
                rec.InitFromDatabase(Me)
                arrRecs.Add(rec)
                ' Logs each file path as it is collected, before anything is deleted;
                ' DeleteTracksFromArray logs it again when it removes the file.
                cLog.Log(szAppPath, cLog.eLogType.eEposErrors, "In DeleteMasterTracks Delete File: " & rec.GetTrackPath(szAppPath))
                Me.MoveNext()
            End While
        End If
        Me.Close()
        Me.DeleteTracksFromArray(szAppPath, arrRecs, "DeleteMasterTracks", cLog.eLogType.eEposErrors)
    End Sub
    ''' <summary>
    ''' Delete a tracking record from the database
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DeleteTrack(ByVal szTransGUID As String, ByVal bLocalTrack As Boolean) As Boolean
        ' Deletes live rows only (IsBackup = 0) with this GUID, in either the local or the master
        ' set. The track file stays on disk.
        Dim iLocalTrack As Integer
        iLocalTrack = 0
        If bLocalTrack Then
            iLocalTrack = 1
        End If
        Return MyBase.Execute("DELETE FROM " & Me.TableName & " WHERE TrackFileName='" & Replace(szTransGUID, "'", "''") & "' AND IsBackup=0 AND LocalTrack=" & iLocalTrack, True)
    End Function

    ''' <summary>
    ''' Delete a tracking record from the database
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DeleteTrack(ByVal lId As Long) As Boolean
        ' Deletes exactly one row by key. DeleteTracksFromArray calls this for each record it is
        ' given.
        Return MyBase.Execute("DELETE FROM " & Me.TableName & " WHERE ID=" & lId, True)
    End Function
    ''' <summary>
    ''' m_bOK is False only when the select could not be opened. m_iDeleteCount is the number of
    ''' rows found and passed on for deletion, not a count of confirmed deletes.
    ''' </summary>
    Class cDeleteTrackResult
        Public m_bOK As Boolean
        Public m_iDeleteCount As Integer
        Public m_szError As String
        Public Sub New()
            m_szError = ""
        End Sub
    End Class
    ''' <summary>
    ''' Matches both live and backup rows for the transaction GUID in the local or master set,
    ''' unlike the GUID overload, which leaves backups alone. Each match loses both its row and its
    ''' track file.
    ''' </summary>
    Public Function DeleteTrack(ByVal objTrans As cTransaction, ByVal szAppPath As String, ByVal eTrackType As eNumTrackingType, ByVal szCallingProc As String) As cDeleteTrackResult
        Dim arrRecs As New Collections.ArrayList
        Dim szSql As String = ""
        Dim objRet As cDeleteTrackResult
        Dim objRec As cTrackMasterRec
        objRet = New cDeleteTrackResult
        objRet.m_bOK = True
        Select Case eTrackType
            Case eNumTrackingType.eLocal
                szSql = "LocalTrack = 1 And TrackFileName='" & Replace(objTrans.TransactionGUID, "'", "''") & "'"
            Case eNumTrackingType.eMaster
                szSql = "LocalTrack = 0 And TrackFileName='" & Replace(objTrans.TransactionGUID, "'", "''") & "'"
        End Select
        ' With eNone, szSql is still empty here, so the WHERE clause has no condition.
        If Me.Open("Select * from TrackingMaster Where " & szSql, False) Then
            While Not Me.EOF
                objRec = New cTrackMasterRec
                objRec.InitFromDatabase(Me)
                arrRecs.Add(objRec)
                Me.MoveNext()
            End While
        Else
            objRet.m_bOK = False
            objRet.m_szError = Me.GetLastError.Description
        End If
        ' The recordset is closed before any delete. After a failed Open the list is empty, so the
        ' count is 0 and nothing is deleted.
        Me.Close()
        objRet.m_iDeleteCount = arrRecs.Count
        If arrRecs.Count > 0 Then
            Me.DeleteTracksFromArray(szAppPath, arrRecs, "DeleteTrack:" & szCallingProc, cLog.eLogType.eEposErrors)
        End If
        Return objRet
    End Function
    ''' <summary>
    ''' For each record, deletes its row by ID, then deletes its file when GetTrackPath returns a
    ''' non-empty path, logging under szCallProc. The row delete's result is not checked, so the
    ''' file is still removed if that delete fails.
    ''' </summary>
    Public Sub DeleteTracksFromArray(ByVal szAppPath As String, ByVal arrRecs As Collections.ArrayList, ByVal szCallProc As String, ByVal eLog As cLog.eLogType)
        If arrRecs.Count > 0 Then
            For Each rec As cTrackMasterRec In arrRecs
                Me.DeleteTrack(rec.m_lId)
                Dim szTrackPath As String
                szTrackPath = rec.GetTrackPath(szAppPath)
                If szTrackPath.Length > 0 Then
                    cLog.Log(szAppPath, eLog, "In " & szCallProc & " Delete File: " & szTrackPath)
                    cUtilities.DeleteFile(szTrackPath)
                End If
            Next
        End If
    End Sub

End Class
