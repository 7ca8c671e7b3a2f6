''' <summary>
''' Stores per-PLU stock countdown rows in the PluStock table, one logical row for each pair of PLU
''' number and countdown type, and keeps copies of them in a shared in-memory cache. The constructor
''' registers table, field and index metadata in shared collections once per process. Each write
''' method opens the matching row, then edits or inserts it and saves it. Most of them hold a shared
''' lock and make up to five attempts, 300 ms apart. The cache is a shared Hashtable keyed
''' "PluNo:CountDownType". FindCache fills it on first use, Cache reloads all of it, and
''' ClearStockLevels and RemoveCacheRec remove entries.
''' </summary>
Public Class cPluStock
    Inherits cRecordset
    ''' <summary>
    ''' These metadata collections are Shared, so every instance returns the same objects, and the
    ''' constructor fills each one only while it is still Nothing.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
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
    Public Sub New()
        MyBase.New()
        Me.TableName = "PluStock"

        ' This block runs only for the first instance; later instances find the shared collection
        ' already set and skip it.
        If (m_CollProgramInfo Is Nothing) Then
            m_CollProgramInfo = New cCollection
            Me.AddProg(cProgramItems.enumProgramOptions.ePlus, "Plu Stock", "frmPlus", 0, True, False, True, True, True, True, False, False, String.Empty, True, String.Empty)
        End If

        If (m_FieldInfo Is Nothing) Then
            m_FieldInfo = New cCollection
            Me.AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            Me.AddField("PluNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, True, String.Empty)
            Me.AddField("CountDownQty", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, String.Empty)
            Me.AddField("EnableCountdown", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, String.Empty)
            Me.AddField("NoSaleBelowZero", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, String.Empty)
            Me.AddField("CountDownType", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            Me.AddField("LastDay", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            Me.AddField("LastMonth", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            Me.AddField("LastYear", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            Me.AddField("LastHour", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            Me.AddField("LastMin", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            Me.AddField("LastSec", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
        End If

        ' The single index covers PluNo plus CountDownType, the same pair that every query and
        ' cache key in this class uses to find a row.
        If (m_CollIndexes Is Nothing) Then
            m_CollIndexes = New cCollection
            Dim sIndexFields(1) As String
            sIndexFields(0) = "PluNo"
            sIndexFields(1) = "CountDownType"
            Me.AddIndex(1, sIndexFields, False)
        End If
    End Sub
    ''' <summary>
    ''' Shared cache of cPluStockRec objects keyed "PluNo:CountDownType", e.g. "1234:1". It stays
    ''' Nothing until Cache, UpdateCache or FindCache first creates it.
    ''' </summary>
    Private Shared m_Cache As Hashtable = Nothing
    ''' <summary>
    ''' The lock object is Shared, so the locked write methods are serialised across all instances
    ''' in the process, not just per object.
    ''' </summary>
    Private Shared ReadOnly m_PluStockUpdateLock As New Object

    ''' <summary>
    ''' Returns the DeleteALL result; the cache is only touched when the delete succeeded.
    ''' </summary>
    Public Function ClearStockLevels(ByVal lPLUNo As Long, ByVal eType As cPluStockRec.eNumCountDownType) As Boolean
        ' ****************************************************************************************************
        '   ClearStockLevel Scarfs db for specified Plu.
        '
        'Params: lPLUNo - if set to -1, all rows scarfed
        ' ****************************************************************************************************
        Dim bOK As Boolean

        ' Any value below 1, such as -1 or 0, takes the delete-everything path, ignores eType and
        ' empties the whole cache.
        If (lPLUNo < 1) Then
            bOK = Me.DeleteALL(String.Empty)

            If (bOK) Then
                If Not (m_Cache Is Nothing) Then
                    m_Cache.Clear()
                End If
            End If

        Else
            bOK = Me.DeleteALL("PLUNO=" & CStr(lPLUNo) & " AND CountDownType=" & CInt(eType))

            If (bOK) Then
                If Not (m_Cache Is Nothing) Then
                    Dim sIndex As String

                    ' Built in the same "PluNo:Type" form as CacheKey, e.g. PLU 1234 with type 1
                    ' gives "1234:1", so only the deleted row's entry is dropped.
                    sIndex = CStr(lPLUNo) & ":" & CInt(eType)

                    If (m_Cache.ContainsKey(sIndex)) Then
                        m_Cache.Remove(sIndex)
                    End If
                End If
            End If
        End If

        Return (bOK)
    End Function

    ''' <summary>
    ''' Inserts or updates the row for objRec's PLU and type from the record's quantity and flags.
    ''' Returns True once Update succeeds, or False after five failed attempts.
    ''' </summary>
    Public Function UpdateDatabase(ByVal objRec As cPluStockRec) As Boolean
        Dim bSaved As Boolean
        SyncLock (m_PluStockUpdateLock)
            For i As Integer = 1 To 5
                ' A failed Open skips this attempt without the 300 ms pause and moves straight to
                ' the next one.
                If (MyBase.Open("Select * From " & Me.TableName & " Where CountDownType=" & objRec.m_eType & " AND PluNo=" & objRec.m_lOffset, False)) Then
                    If (Not (Me.EOF)) Then
                        'UPDATE
                        MyBase.Edit()
                    Else
                        'NEW RECORD
                        MyBase.AddNew()
                        ' New rows need their key columns set here; edited rows already carry
                        ' them.
                        MyBase.Fields("PluNo", Nothing) = objRec.m_lOffset
                        MyBase.Fields("CountDownType", Nothing) = objRec.m_eType
                    End If

                    'POPULATE RECORD
                    MyBase.Fields("CountDownQty", Nothing) = objRec.m_dPluCountDownQty
                    MyBase.Fields("EnableCountdown", Nothing) = objRec.m_bEnablePluCountdown
                    MyBase.Fields("NoSaleBelowZero", Nothing) = objRec.m_bPhohibitSaleBelowZero

                    With objRec.LastUpdatedDate
                        ' A date in year 2000 or earlier, including an unset Date (year 1), leaves
                        ' the Last* columns as they are, so an edit keeps the previous stamp.
                        If .Year > 2000 Then
                            MyBase.Fields("LastDay", Nothing) = .Day
                            MyBase.Fields("LastMonth", Nothing) = .Month
                            MyBase.Fields("LastYear", Nothing) = .Year
                            MyBase.Fields("LastHour", Nothing) = .Hour
                            MyBase.Fields("LastMin", Nothing) = .Minute
                            MyBase.Fields("LastSec", Nothing) = .Second
                        End If
                    End With

                    bSaved = MyBase.Update()
                    ' Closed before the retry check so that each attempt starts with a fresh Open.
                    MyBase.Close()
                    If (bSaved) Then
                        Exit For
                    Else
                        ' The pause also follows the fifth failed save, so five failures wait 1.5
                        ' s in total.
                        System.Threading.Thread.Sleep(300)
                    End If
                End If
            Next
        End SyncLock

        Return (bSaved)
    End Function
    ''' <summary>
    ''' Overwrites only CountDownQty on an existing row. A missing row counts as success and nothing
    ''' is inserted.
    ''' </summary>
    Public Function UpdateCountDownQty(ByVal lOffset As Long, ByVal dQty As Double, ByVal eType As cPluStockRec.eNumCountDownType) As Boolean
        Dim bSaved As Boolean

        SyncLock (m_PluStockUpdateLock)
            For i As Integer = 1 To 5
                If (MyBase.Open("Select * From " & Me.TableName & " Where CountDownType=" & eType & " AND PluNo=" & lOffset, False)) Then
                    If (Not (Me.EOF)) Then
                        'UPDATE
                        MyBase.Edit()
                        MyBase.Fields("CountDownQty", Nothing) = dQty
                        bSaved = MyBase.Update()
                    Else
                        ' A missing row is treated as done, so the loop exits rather than
                        ' retrying.
                        bSaved = True
                    End If
                Else
                    bSaved = False
                End If
                ' Close runs after every attempt, including one whose Open failed, and that
                ' failure is also followed by the pause.
                MyBase.Close()
                If (bSaved) Then
                    Exit For
                Else
                    System.Threading.Thread.Sleep(300)
                End If
            Next
        End SyncLock

        Return (bSaved)
    End Function
    ''' <summary>
    ''' Makes a single attempt with no retry. Returns True only when the row exists, its quantity is
    ''' 0 or less, NoSaleBelowZero was set and clearing the flag saved. Every other case returns
    ''' False, including a row that needed no change.
    ''' </summary>
    Public Function ResetCountDownIfZero(ByVal lOffset As Long, ByVal eType As cPluStockRec.eNumCountDownType) As Boolean
        Dim bSaved As Boolean

        SyncLock (m_PluStockUpdateLock)
            If (MyBase.Open("Select * From " & Me.TableName & " Where CountDownType=" & eType & " AND PluNo=" & lOffset, False)) Then
                If (Not (Me.EOF)) Then
                    If (Me.DoubleValue("CountDownQty") <= 0 AndAlso Me.BoolValue("NoSaleBelowZero")) Then
                        'UPDATE
                        MyBase.Edit()
                        'REMOVE NO SALE BELOW ZERO FLAG.
                        MyBase.Fields("NoSaleBelowZero", Nothing) = False
                        bSaved = MyBase.Update()
                    End If
                Else
                    bSaved = False
                End If
            Else
                bSaved = False
            End If
            MyBase.Close()
        End SyncLock

        Return (bSaved)
    End Function

    ''' <summary>
    ''' Inserts or updates a row with countdown enabled and the given balance and flag, leaving the
    ''' Last* columns untouched. Unlike the other writers it takes no lock and makes one attempt.
    ''' </summary>
    Public Function AddRec(ByVal lOffset As Long, ByVal eType As cPluStockRec.eNumCountDownType, ByVal dBalance As Double, ByVal bNoSaleBelowZero As Boolean) As Boolean
        Dim bOK As Boolean

        If (MyBase.Open("Select * From " & Me.TableName & " Where CountDownType=" & eType & " AND PluNo=" & lOffset, False)) Then
            If (Not (Me.EOF)) Then
                'UPDATE
                MyBase.Edit()
            Else
                'NEW RECORD
                MyBase.AddNew()
                MyBase.Fields("PluNo", Nothing) = lOffset
                MyBase.Fields("CountDownType", Nothing) = eType
            End If

            MyBase.Fields("CountDownQty", Nothing) = dBalance
            MyBase.Fields("EnableCountdown", Nothing) = True
            MyBase.Fields("NoSaleBelowZero", Nothing) = bNoSaleBelowZero

            bOK = MyBase.Update()
            MyBase.Close()
        End If

        Return (bOK)
    End Function
    ''' <summary>
    ''' Writes every column, including the supplied time-stamp parts, and returns a cPluStockRec
    ''' read back from the saved row. It returns Nothing if no save succeeded; an exception ends the
    ''' attempts and also gives Nothing.
    ''' </summary>
    Public Overloads Function UpdateRec(ByVal eType As cPluStockRec.eNumCountDownType, ByVal lOffset As Long, ByVal dQty As Double, ByVal bEnabledCountdown As Boolean, ByVal bNoSaleBelowZero As Boolean, ByVal iDay As Integer, ByVal iMonth As Integer, ByVal iYear As Integer, ByVal iHour As Integer, ByVal iMin As Integer, ByVal iSec As Integer) As cPluStockRec
        Dim objStockRec As cPluStockRec = Nothing

        Try
            'DIFFERENT ROUTINE TO UPDATEREC FOR IF HAND HELD IS SELLING THIS ITEM AND WE WANT IMMEDIATE UPDATE
            SyncLock (m_PluStockUpdateLock)
                For i As Integer = 1 To 5
                    If (MyBase.Open("Select * From " & Me.TableName & " Where CountDownType=" & eType & " AND PluNo=" & lOffset, False)) Then
                        If (Not (Me.EOF)) Then
                            MyBase.Edit()  'UPDATE
                        Else
                            'NEW RECORD
                            MyBase.AddNew()
                            MyBase.Fields("PluNo", Nothing) = lOffset
                            MyBase.Fields("CountDownType", Nothing) = eType
                        End If

                        'POPULATE MASTER FILE
                        MyBase.Fields("CountDownQty", Nothing) = dQty
                        MyBase.Fields("EnableCountdown", Nothing) = bEnabledCountdown
                        MyBase.Fields("NoSaleBelowZero", Nothing) = bNoSaleBelowZero

                        MyBase.Fields("LastDay", Nothing) = iDay
                        MyBase.Fields("LastMonth", Nothing) = iMonth
                        MyBase.Fields("LastYear", Nothing) = iYear
                        MyBase.Fields("LastHour", Nothing) = iHour
                        MyBase.Fields("LastMin", Nothing) = iMin
                        MyBase.Fields("LastSec", Nothing) = iSec

                        Dim bSaved As Boolean = MyBase.Update()
                        If (bSaved) Then
                            ' Read from the recordset before Close, while it still holds the row
                            ' just saved.
                            objStockRec = New cPluStockRec
                            objStockRec.InitFromDatabase(Me)
                        End If

                        MyBase.Close()

                        If (bSaved) Then
                            Exit For
                        Else
                            System.Threading.Thread.Sleep(300)
                        End If
                    End If
                Next
            End SyncLock

        Catch ex As Exception

        End Try

        Return (objStockRec)
    End Function
    ''' <summary>
    ''' The same insert-or-update, driven by a cPluStockRec and returning only whether the save
    ''' succeeded. Exceptions are swallowed and give False.
    ''' </summary>
    Public Overloads Function UpdateRec(ByVal objStockRec As cPluStockRec) As Boolean
        Dim bSaved As Boolean = False

        Try
            'DIFFERENT ROUTINE TO UPDATEREC FOR IF HAND HELD IS SELLING THIS ITEM AND WE WANT IMMEDIATE UPDATE
            SyncLock (m_PluStockUpdateLock)
                For i As Integer = 1 To 5
                    If (MyBase.Open("Select * From " & Me.TableName & " Where CountDownType=" & objStockRec.m_eType & " AND PluNo=" & objStockRec.m_lOffset, False)) Then
                        If (Not (Me.EOF)) Then
                            MyBase.Edit()  'UPDATE
                        Else
                            'NEW RECORD
                            MyBase.AddNew()
                            MyBase.Fields("PluNo", Nothing) = objStockRec.m_lOffset
                            MyBase.Fields("CountDownType", Nothing) = objStockRec.m_eType
                        End If

                        'POPULATE MASTER FILE
                        MyBase.Fields("CountDownQty", Nothing) = objStockRec.m_dPluCountDownQty
                        MyBase.Fields("EnableCountdown", Nothing) = objStockRec.m_bEnablePluCountdown
                        MyBase.Fields("NoSaleBelowZero", Nothing) = objStockRec.m_bPhohibitSaleBelowZero

                        ' The cut-off here is 1900, not UpdateDatabase's 2000, so a 1950 date is
                        ' written by this method but skipped by UpdateDatabase.
                        If objStockRec.LastUpdatedDate.Year > 1900 Then
                            MyBase.Fields("LastDay", Nothing) = objStockRec.LastUpdatedDate.Day
                            MyBase.Fields("LastMonth", Nothing) = objStockRec.LastUpdatedDate.Month
                            MyBase.Fields("LastYear", Nothing) = objStockRec.LastUpdatedDate.Year
                            MyBase.Fields("LastHour", Nothing) = objStockRec.LastUpdatedDate.Hour
                            MyBase.Fields("LastMin", Nothing) = objStockRec.LastUpdatedDate.Minute
                            MyBase.Fields("LastSec", Nothing) = objStockRec.LastUpdatedDate.Second
                        End If

                        bSaved = MyBase.Update()
                        MyBase.Close()
                        If (bSaved) Then
                            Exit For
                        Else
                            System.Threading.Thread.Sleep(300)
                        End If
                    End If
                Next
            End SyncLock

        Catch ex As Exception

        End Try

        Return (bSaved)
    End Function
    ''' <summary>
    ''' Removes rows that repeat an earlier row's type and PLU pair, keeping the first one read and
    ''' deleting the later ones by ID. If any were deleted, it then reloads the cache.
    ''' </summary>
    Public Overrides Sub CleanUpRecords(ByVal szAppPath As String)
        Dim arrDelete As New ArrayList
        Dim arrCheck As New Hashtable

        'Check for duplicate records and delete them
        If (MyBase.Open("Select * From PluStock", True)) Then
            Dim szPlu As String

            While Not (Me.EOF)
                ' This local key is "Type:PLU", the reverse of the cache key, and is used only to
                ' spot duplicates here. E.g. if rows ID 5 and ID 9 are both type 1 PLU 1234 and
                ' are read in that order, ID 9 is deleted.
                szPlu = CStr(Me.IntValue("CountDownType")) & ":" & CStr(Me.LongValue("PLUNo"))
                If Not (arrCheck.ContainsKey(szPlu)) Then
                    arrCheck.Add(szPlu, szPlu)
                Else
                    arrDelete.Add(Me.LongValue("ID"))
                End If
                Me.MoveNext()
            End While
        End If
        MyBase.Close()

        If (arrDelete.Count > 0) Then
            For Each lOffset As Long In arrDelete
                MyBase.DeleteALL("ID=" & lOffset)
            Next
            ' Rebuilds the whole cache so entries for deleted rows do not linger.
            Me.Cache()
        End If
        arrDelete.Clear()

    End Sub
    ''' <summary>
    ''' Subtracts dQtyToDeduct from CountDownQty and stamps the given time, creating the row if it
    ''' is missing. It ignores EnableCountdown and NoSaleBelowZero, so 5 minus 2 gives 3 and 1 minus
    ''' 2 gives -1. Returns the re-read record, or Nothing on failure or exception.
    ''' </summary>
    Public Function DeductQty(ByVal eType As cPluStockRec.eNumCountDownType, ByVal lPluNo As Long, ByVal dQtyToDeduct As Double, ByVal iDay As Integer, ByVal iMonth As Integer, ByVal iYear As Integer, ByVal iHour As Integer, ByVal iMin As Integer, ByVal iSec As Integer) As cPluStockRec
        Dim objStockRec As cPluStockRec = Nothing
        Dim bSaved As Boolean = False

        Try
            SyncLock (m_PluStockUpdateLock)
                For i As Integer = 1 To 5
                    If (MyBase.Open("Select * From " & Me.TableName & " Where CountDownType=" & eType & " AND PluNo=" & lPluNo, False)) Then
                        If (Not (Me.EOF)) Then
                            MyBase.Edit()  'UPDATE
                        Else
                            MyBase.AddNew()
                            MyBase.Fields("CountDownType", Nothing) = eType
                            MyBase.Fields("PluNo", Nothing) = lPluNo
                        End If

                        'UPDATE QTY
                        MyBase.Fields("CountDownQty", Nothing) = MyBase.Fields("CountDownQty", Nothing) - dQtyToDeduct

                        'STAMP WITH CURRENT DATETIME
                        MyBase.Fields("LastDay", Nothing) = iDay
                        MyBase.Fields("LastMonth", Nothing) = iMonth
                        MyBase.Fields("LastYear", Nothing) = iYear
                        MyBase.Fields("LastHour", Nothing) = iHour
                        MyBase.Fields("LastMin", Nothing) = iMin
                        MyBase.Fields("LastSec", Nothing) = iSec

                        bSaved = MyBase.Update()

                        If (bSaved) Then
                            objStockRec = New cPluStockRec
                            objStockRec.InitFromDatabase(Me)
                        End If
                    End If
                    ' Close runs after every attempt, and a failed Open also leads to the pause.
                    MyBase.Close()
                    If (bSaved) Then
                        Exit For
                    Else
                        System.Threading.Thread.Sleep(300)
                    End If
                Next
            End SyncLock

        Catch ex As Exception
            ' On an exception the recordset is closed and Nothing is returned.
            MyBase.Close()
        End Try

        Return (objStockRec)
    End Function
    ''' <summary>
    ''' Sets the quantity on an enabled row, or inserts an enabled row if none exists, and leaves a
    ''' disabled row untouched. The disabled case counts as success but returns Nothing.
    ''' </summary>
    Public Function SetQty(ByVal eType As cPluStockRec.eNumCountDownType, ByVal lPluNo As Long, ByVal dQty As Double) As cPluStockRec
        Dim objStockRec As cPluStockRec = Nothing
        Dim bSaved As Boolean = False

        Try
            SyncLock (m_PluStockUpdateLock)
                For i As Integer = 1 To 5
                    If (MyBase.Open("Select * From " & Me.TableName & " Where CountDownType=" & eType & " AND PluNo=" & lPluNo, False)) Then
                        If (Not (Me.EOF)) Then
                            If Me.BoolValue("EnableCountdown") Then
                                MyBase.Edit()  'UPDATE
                                MyBase.Fields("CountDownQty", Nothing) = dQty

                                ' With NoSaleBelowZero set, a quantity under 1 read back here is
                                ' stored as 0, e.g. 0.5 or -3 both become 0. Without the flag it
                                ' is stored as given.
                                If Me.DoubleValue("CountDownQty") < 1 Then
                                    If Me.BoolValue("NoSaleBelowZero") Then
                                        MyBase.Fields("CountDownQty", Nothing) = 0
                                    End If
                                End If


                                ' When nothing differs the write is skipped but still counts as
                                ' success, so the loop ends.
                                If (MyBase.DataHasChanged) Then
                                    bSaved = MyBase.Update()
                                Else
                                    bSaved = True
                                End If

                                If (bSaved) Then
                                    objStockRec = New cPluStockRec
                                    objStockRec.InitFromDatabase(Me)
                                End If
                            Else
                                bSaved = True
                            End If

                        Else
                            'COUNTDOWN REC N/A - ADD NEW ONE
                            MyBase.AddNew()
                            ' New rows are enabled and take dQty as given; NoSaleBelowZero and the
                            ' Last* columns are not set here.
                            MyBase.Fields("EnableCountdown", Nothing) = True
                            MyBase.Fields("CountDownQty", Nothing) = dQty
                            MyBase.Fields("CountDownType", Nothing) = eType
                            MyBase.Fields("PluNo", Nothing) = lPluNo

                            bSaved = MyBase.Update()

                            If (bSaved) Then
                                objStockRec = New cPluStockRec
                                objStockRec.InitFromDatabase(Me)
                            End If

                        End If

                    End If
                    MyBase.Close()
                    If (bSaved) Then
                        Exit For
                    Else
                        System.Threading.Thread.Sleep(300)
                    End If
                Next
            End SyncLock

        Catch ex As Exception

        End Try

        Return (objStockRec)
    End Function
    ''' <summary>
    ''' Reads the row straight from the table, bypassing m_Cache, and returns Nothing when no row
    ''' matches.
    ''' </summary>
    Public Function GetStockRec(ByVal eType As cPluStockRec.eNumCountDownType, ByVal lPluNo As Long) As cPluStockRec
        Dim objStockRec As cPluStockRec = Nothing

        If (MyBase.Open("Select * From " & Me.TableName & " Where CountDownType=" & eType & " AND PluNo=" & lPluNo, True)) Then
            If (Not (Me.EOF)) Then
                objStockRec = New cPluStockRec
                objStockRec.InitFromDatabase(Me)
            End If
        End If
        MyBase.Close()

        Return (objStockRec)
    End Function

    ''' <summary>
    ''' Works like DeductQty but never inserts: a missing row, or one with countdown disabled,
    ''' counts as success and returns Nothing. On an enabled row, 5 minus 2 leaves 3, while 0.5
    ''' minus 1 gives -0.5, which becomes 0 when NoSaleBelowZero is set.
    ''' </summary>
    Public Function DeductQtyIfExists(ByVal eType As cPluStockRec.eNumCountDownType, ByVal lPluNo As Long, ByVal dQtyToDeduct As Double, ByVal iDay As Integer, ByVal iMonth As Integer, ByVal iYear As Integer, ByVal iHour As Integer, ByVal iMin As Integer, ByVal iSec As Integer) As cPluStockRec
        Dim objStockRec As cPluStockRec = Nothing
        Dim bSaved As Boolean = False

        Try
            SyncLock (m_PluStockUpdateLock)
                For i As Integer = 1 To 5
                    If (MyBase.Open("Select * From " & Me.TableName & " Where CountDownType=" & eType & " AND PluNo=" & lPluNo, False)) Then
                        If (Not (Me.EOF)) Then
                            If Me.BoolValue("EnableCountdown") Then
                                MyBase.Edit()  'UPDATE
                                MyBase.Fields("CountDownQty", Nothing) = MyBase.Fields("CountDownQty", Nothing) - dQtyToDeduct

                                'STAMP WITH CURRENT DATETIME
                                MyBase.Fields("LastDay", Nothing) = iDay
                                MyBase.Fields("LastMonth", Nothing) = iMonth
                                MyBase.Fields("LastYear", Nothing) = iYear
                                MyBase.Fields("LastHour", Nothing) = iHour
                                MyBase.Fields("LastMin", Nothing) = iMin
                                MyBase.Fields("LastSec", Nothing) = iSec

                                ' The same clamp as in SetQty, applied after the deduction.
                                If (Me.DoubleValue("CountDownQty") < 1) Then
                                    If Me.BoolValue("NoSaleBelowZero") Then
                                        MyBase.Fields("CountDownQty", Nothing) = 0
                                    End If
                                End If

                                If (MyBase.DataHasChanged) Then
                                    bSaved = MyBase.Update()
                                Else
                                    bSaved = True
                                End If

                                If (bSaved) Then
                                    objStockRec = New cPluStockRec
                                    objStockRec.InitFromDatabase(Me)
                                End If
                            Else
                                bSaved = True
                            End If

                        Else
                            bSaved = True
                        End If

                    End If
                    MyBase.Close()
                    If (bSaved) Then
                        Exit For
                    Else
                        System.Threading.Thread.Sleep(300)
                    End If
                Next
            End SyncLock

        Catch ex As Exception

        End Try

        Return (objStockRec)
    End Function


#Region "Cache Routines"

    ''' <summary>
    ''' Ignores Nothing or empty keys; a key not in the cache is a no-op.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If (szKey Is Nothing) OrElse (szKey.Length < 1) Then Exit Sub
        If Not (m_Cache Is Nothing) Then
            If (m_Cache.Contains(szKey) = True) Then m_Cache.Remove(szKey)
        End If
    End Sub


    ''' <summary>
    ''' Key of the current row, PluNo then CountDownType, e.g. "1234:1". It must match the format
    ''' that FindCache and ClearStockLevels build.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return (Me.LongValue("PluNo") & ":" & Me.LongValue("CountDownType"))
        End Get
    End Property


    ''' <summary>
    ''' Refreshes the cache entry for the current row in place, so an object already returned by
    ''' FindCache gets the new values rather than being replaced.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        'Update cache record
        Dim objRec As cPluStockRec
        Dim szIndex As String = Me.CacheKey

        If (m_Cache Is Nothing) Then m_Cache = New Hashtable
        If Not (m_Cache Is Nothing) Then
            If (m_Cache.ContainsKey(szIndex)) Then
                objRec = CType(m_Cache.Item(szIndex), cPluStockRec)
            Else
                objRec = New cPluStockRec
                m_Cache.Add(szIndex, objRec)
            End If
            objRec.InitFromDatabase(Me)
        End If
    End Sub
    ''' <summary>
    ''' Empties the cache and reloads every row, ordered by PluNo. If two rows share a key, the
    ''' later row read overwrites the same entry.
    ''' </summary>
    Public Overrides Sub Cache()
        ' ****************************************************************************************************
        ' * Cache whole database
        ' ****************************************************************************************************
        If (m_Cache Is Nothing) Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If

        If (MyBase.Open("Select * from PluStock order by PluNo", True)) Then
            While Not (EOF)
                UpdateCache()
                MoveNext()
            End While
        End If

        MyBase.Close()
    End Sub
    ''' <summary>
    ''' Returns the object held in the cache itself. The first call loads the whole table through
    ''' Cache; after that, a key that is not found returns Nothing without querying the database.
    ''' </summary>
    Public Function FindCache(ByVal eType As cPluStockRec.eNumCountDownType, ByVal lOffset As Long) As cPluStockRec
        ' ****************************************************************************************************
        '   Function looks in cache for Plu by number.  If not found, NOTHING is returned
        '
        ' ****************************************************************************************************
        Dim objRec As cPluStockRec
        Dim szIndex As String = lOffset & ":" & CInt(eType)

        If (m_Cache Is Nothing) Then Me.Cache()
        If (m_Cache.ContainsKey(szIndex)) Then
            objRec = CType(m_Cache.Item(szIndex), cPluStockRec)
        Else
            objRec = Nothing
        End If

        Return (objRec)
    End Function

#End Region

End Class
