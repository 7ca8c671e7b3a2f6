''' <summary>
''' Hands out sequential numbers for each control type, keeping one row per type in the Control
''' table: ControlNo identifies the type and NextNo holds the number the next caller gets. The first
''' instance builds the shared field layout, the ControlNo index and the per-type limits table under
''' a lock, and every later instance reads them. NextNumber returns the stored NextNo and writes
''' back NextNo + 1, or 1 once the type's limit is reached. RollBack can undo that step, Reset and
''' ResetDailyNextNos write a type's reset value, UpDateNextNo writes any value, and CurrentNumber
''' only reads. Each write opens the row, edits it or adds it, updates and closes, and retries while
''' Update returns False.
''' </summary>
Public Class cControl : Inherits cRecordset

    ''' <summary>
    ''' Shared by all instances and filled once by the constructor; the FieldInfo, IndexInfo and
    ''' ProgramInfo overrides return these collections instead of per-instance copies.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' Keyed by ControlTypes and holding a cControlLimits for each key. A type with no entry here
    ''' wraps only at Long.MaxValue, resets to 1 and is skipped by ResetDailyNextNos.
    ''' </summary>
    Private Shared m_CollControlMaxValues As System.Collections.Hashtable
    ''' <summary>
    ''' Guards the one-time build of the shared collections so that two first constructions running
    ''' at once cannot both fill them; a second Hashtable.Add of the same key would throw.
    ''' </summary>
    Private Shared m_objLock As Object = New Object

    ''' <summary>
    ''' Result of Reset: m_bRet is whether an Update succeeded, and m_lResetVal is the value written
    ''' to NextNo.
    ''' </summary>
    Public Class cResetVal
        Public m_bRet As Boolean
        Public m_lResetVal As Long
    End Class

    ''' <summary>
    ''' Per-type settings, fixed when built: MaxValue is the stored NextNo at which NextNumber
    ''' writes 1 instead of NextNo + 1, ResetAtEOD decides whether ResetDailyNextNos touches the
    ''' type, and ResetToVal is what Reset writes.
    ''' </summary>
    Private Class cControlLimits
        Private m_lMaxValue As Long
        Private m_bResetAtEOD As Boolean
        Private m_eType As ControlTypes
        Private m_iResetVal As Integer = 0
        Public ReadOnly Property ResetToVal As Integer
            Get
                Return m_iResetVal
            End Get
        End Property

        Public ReadOnly Property MaxValue As Long
            Get
                Return m_lMaxValue
            End Get
        End Property

        Public ReadOnly Property ResetAtEOD As Boolean
            Get
                Return m_bResetAtEOD
            End Get
        End Property

        Public ReadOnly Property ControlType As ControlTypes
            Get
                Return m_eType
            End Get
        End Property

        Public Sub New(ByVal eType As ControlTypes _
                       , ByVal lMaxValue As Long _
                       , ByVal bResetAtEOD As Boolean, ByVal iResetToVal As Integer)

            m_eType = eType
            m_lMaxValue = lMaxValue
            m_bResetAtEOD = bResetAtEOD
            m_iResetVal = iResetToVal

        End Sub

    End Class

    ''' <summary>
    ''' These integer values are stored in the ControlNo column, so changing an existing value would
    ''' point it at another type's row; 5, 8 and 13 are not assigned.
    ''' </summary>
    Public Enum ControlTypes
        eUNKNOWN = 0
        eSessionNo = 1
        eBillNumber = 2
        eTicketNo = 3
        eFoodWaitingTime = 4
        eTableSequence = 6
        eTabSequence = 7

        eIngenicoSeq = 9
        eMediaSeqNo = 10
        eKVDocSeqNo = 11

        eLogicGroupTransNo = 12
        eLogicGroupTransRef = 14

        eOrderNo = 15

        eYOYOPayment = 16
        ePaySenceSeqNo = 17
        eCustomerFeedBackID = 18
        eIntervalOrderNo = 19
        eRoomsTicketNo = 20
        eQSRCheckNo = 21

        ePepperID = 22
        ePagerSeq = 23
        eFishBowlSeqNo = 24
        eFidelioPostingSeq = 25

        eEagleEyeTransNo = 26
        eVerifonePoint = 27
        eRoomPostingSequence = 28

        eAtreemoLoyalty = 29

        eAdyen = 30
        eNeon = 31

        eThankQ = 32
        ePosLinkWastage = 33
        eRetailForceDocId = 34
    End Enum

    Public ReadOnly Overrides Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property

    Public ReadOnly Overrides Property ProgramInfo() As cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property

    Public ReadOnly Overrides Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property

    ''' <summary>
    ''' TableName is set for every instance, but each shared collection is built only while it is
    ''' still Nothing, so the definitions below run once per process.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.TableName = "Control"
        SyncLock m_objLock
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            Call AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            Call AddField("ControlNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, String.Empty)
            Call AddField("NextNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
        End If

        If (m_CollIndexes Is Nothing) Then
            m_CollIndexes = New cCollection
            ' Every query in this class filters on ControlNo, which is the column this index
            ' covers.
            Call Me.AddIndex(1, New String() {"ControlNo"}, False)
        End If


        'So that we can make sure that every control gets has the max value else it rolls to zero.
        If m_CollControlMaxValues Is Nothing Then
            m_CollControlMaxValues = New System.Collections.Hashtable

            'To keep it backward compatible (System old code handles the zero)
            m_CollControlMaxValues.Add(ControlTypes.eSessionNo, New cControlLimits(ControlTypes.eSessionNo, Integer.MaxValue, True, 1))
            m_CollControlMaxValues.Add(ControlTypes.eBillNumber, New cControlLimits(ControlTypes.eBillNumber, Integer.MaxValue, True, 1))
            m_CollControlMaxValues.Add(ControlTypes.eTicketNo, New cControlLimits(ControlTypes.eTicketNo, Integer.MaxValue, True, 1))
            m_CollControlMaxValues.Add(ControlTypes.eFoodWaitingTime, New cControlLimits(ControlTypes.eFoodWaitingTime, Integer.MaxValue, False, 0))
            '------------------------------------------------------------------------------------------------------------------------------------------------
            'To prevent an unwanted overflow
            m_CollControlMaxValues.Add(ControlTypes.eTableSequence, New cControlLimits(ControlTypes.eTableSequence, Integer.MaxValue, True, 1))
            m_CollControlMaxValues.Add(ControlTypes.eTabSequence, New cControlLimits(ControlTypes.eTabSequence, Integer.MaxValue, True, 1))
            ' Capped at 99 with no daily reset, so numbers cycle 1..99: a stored 99 is returned
            ' and 1 is written back.
            m_CollControlMaxValues.Add(ControlTypes.eIngenicoSeq, New cControlLimits(ControlTypes.eIngenicoSeq, 99, False, 1))
            m_CollControlMaxValues.Add(ControlTypes.eMediaSeqNo, New cControlLimits(ControlTypes.eMediaSeqNo, Integer.MaxValue, True, 1))
            m_CollControlMaxValues.Add(ControlTypes.eKVDocSeqNo, New cControlLimits(ControlTypes.eKVDocSeqNo, Integer.MaxValue, True, 1))

            m_CollControlMaxValues.Add(ControlTypes.eLogicGroupTransNo, New cControlLimits(ControlTypes.eLogicGroupTransNo, Integer.MaxValue, True, 1))
            m_CollControlMaxValues.Add(ControlTypes.eLogicGroupTransRef, New cControlLimits(ControlTypes.eLogicGroupTransRef, Integer.MaxValue, True, 1))

            m_CollControlMaxValues.Add(ControlTypes.eOrderNo, New cControlLimits(ControlTypes.eOrderNo, Integer.MaxValue, True, 1))

            ' A limit of Long.MaxValue adds nothing beyond the Long.MaxValue check already made in
            ' NextNumber.
            m_CollControlMaxValues.Add(ControlTypes.eYOYOPayment, New cControlLimits(ControlTypes.eYOYOPayment, Long.MaxValue, True, 1))
            m_CollControlMaxValues.Add(ControlTypes.ePaySenceSeqNo, New cControlLimits(ControlTypes.ePaySenceSeqNo, 999999, True, 1))
            m_CollControlMaxValues.Add(ControlTypes.eCustomerFeedBackID, New cControlLimits(ControlTypes.eCustomerFeedBackID, 9999, True, 1))
            m_CollControlMaxValues.Add(ControlTypes.eIntervalOrderNo, New cControlLimits(ControlTypes.eIntervalOrderNo, Integer.MaxValue, True, 1))
            m_CollControlMaxValues.Add(ControlTypes.eRoomsTicketNo, New cControlLimits(ControlTypes.eRoomsTicketNo, Integer.MaxValue, True, 1))
            m_CollControlMaxValues.Add(ControlTypes.eQSRCheckNo, New cControlLimits(ControlTypes.eQSRCheckNo, Long.MaxValue, True, 1))

            m_CollControlMaxValues.Add(ControlTypes.ePepperID, New cControlLimits(ControlTypes.ePepperID, Long.MaxValue, True, 1))
            m_CollControlMaxValues.Add(ControlTypes.ePagerSeq, New cControlLimits(ControlTypes.ePagerSeq, Integer.MaxValue, True, 1))
            m_CollControlMaxValues.Add(ControlTypes.eFishBowlSeqNo, New cControlLimits(ControlTypes.eFishBowlSeqNo, Integer.MaxValue, True, 1))
            m_CollControlMaxValues.Add(ControlTypes.eFidelioPostingSeq, New cControlLimits(ControlTypes.eFidelioPostingSeq, Integer.MaxValue, True, 1))
            m_CollControlMaxValues.Add(ControlTypes.eEagleEyeTransNo, New cControlLimits(ControlTypes.eEagleEyeTransNo, Integer.MaxValue, True, 1))
            ' 9999999999 is beyond the Integer range, so this limit is a Long literal; this type
            ' is not reset at end of day.
            m_CollControlMaxValues.Add(ControlTypes.eVerifonePoint, New cControlLimits(ControlTypes.eVerifonePoint, 9999999999, False, 1))

            m_CollControlMaxValues.Add(ControlTypes.eRoomPostingSequence, New cControlLimits(ControlTypes.eRoomPostingSequence, 9999999, True, 1))
            m_CollControlMaxValues.Add(ControlTypes.eAtreemoLoyalty, New cControlLimits(ControlTypes.eAtreemoLoyalty, 9999999, True, 1))

            m_CollControlMaxValues.Add(ControlTypes.eAdyen, New cControlLimits(ControlTypes.eAdyen, 9999999, True, 1))
            m_CollControlMaxValues.Add(ControlTypes.eNeon, New cControlLimits(ControlTypes.eNeon, 9999999, True, 1))
            m_CollControlMaxValues.Add(ControlTypes.eThankQ, New cControlLimits(ControlTypes.eThankQ, 9999999, True, 1))

            m_CollControlMaxValues.Add(ControlTypes.ePosLinkWastage, New cControlLimits(ControlTypes.ePosLinkWastage, 9999999, True, 1))
            m_CollControlMaxValues.Add(ControlTypes.eRetailForceDocId, New cControlLimits(ControlTypes.eRetailForceDocId, 9999999, True, 1))
            '------------------------------------------------------------------------------------------------------------------------------------------------
        End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Left empty, so nothing runs when the base class asks this table to refresh a cache.
    ''' </summary>
    Public Overrides Sub UpdateCache()


    End Sub

    ''' <summary>
    ''' Searches on the integer value of the enum, since that is what ControlNo stores.
    ''' </summary>
    Public Function FindControl(ByVal eType As ControlTypes) As Boolean

        Return [Find]("ControlNo=" & CInt(eType), False)

    End Function

    ''' <summary>
    ''' Calls Reset for each type whose limits have ResetAtEOD set. Types without an entry, and the
    ''' entries built with False, keep their numbers. Hashtable enumeration order is not fixed, and
    ''' the results of Reset are ignored.
    ''' </summary>
    Public Sub ResetDailyNextNos()
        Dim oCtrlLimits As cControlLimits = Nothing

        If Not m_CollControlMaxValues Is Nothing Then
            For Each oKV As System.Collections.DictionaryEntry In m_CollControlMaxValues

                oCtrlLimits = oKV.Value

                If Not oCtrlLimits Is Nothing AndAlso oCtrlLimits.ResetAtEOD Then
                    Reset(oCtrlLimits.ControlType)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' NextNumber leaves the row at returned + 1, so NextNo - 1 equals lGotNextNo only if nobody
    ''' has taken a number since. For example, got 41 and stored 42, so 42 is written back as 41. If
    ''' another caller took 42, the row holds 43 and nothing changes. After a wrap the row holds 1,
    ''' so 1 - 1 = 0 never matches. A zero or negative lGotNextNo, such as NextNumber's failure
    ''' value, does nothing. There is no retry, and the result of Update is ignored.
    ''' </summary>
    Public Sub RollBack(ByVal eType As ControlTypes, ByVal lGotNextNo As Long)
        'In memory we used this nextno, but 
        'someone else may have got this same one,
        'That is we got roll-backed.

        If lGotNextNo > 0 Then
            If Me.Open("Select * from Control Where ControlNo = " & CInt(eType), False) Then
                If Not Me.EOF Then
                    Dim lNextNo As Long = Me.LongValue("NextNo")
                    lNextNo = lNextNo - 1

                    'That is, we have still got the next no, then we can bring it back.
                    'oterwise, don't care. 
                    If lNextNo = lGotNextNo Then
                        Me.Edit()
                        Me.Fields("NextNo", Nothing) = lNextNo
                        Me.Update()
                    End If
                End If
            End If

            ' Close runs even when Open failed.
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Makes up to eleven attempts, since the counter is checked before each try and the loop exits
    ''' once it passes 10. An attempt fails when Open fails or Update returns False, and after the
    ''' last failure the method returns 0. If the row is missing it is created, 1 is returned, and 2
    ''' is stored.
    ''' </summary>
    Public Function NextNumber(ByVal eType As ControlTypes) As Long
        Dim iTrySomeMoreTimes As Integer = 0
        Dim bRet As Boolean = False
        Dim lReturn As Long
        Dim oCtrlLimits As cControlLimits = Nothing

        If Not m_CollControlMaxValues Is Nothing AndAlso m_CollControlMaxValues.ContainsKey(eType) Then
            oCtrlLimits = CType(m_CollControlMaxValues.Item(eType), cControlLimits)
        End If

        While Not bRet
            ' 0 is the failure value, and RollBack ignores it.
            If iTrySomeMoreTimes > 10 Then
                lReturn = 0
                Exit While
            Else
                If Me.Open("Select * from Control Where ControlNo = " & CInt(eType), False) Then
                    If Not Me.EOF Then
                        lReturn = Me.LongValue("NextNo")

                        Me.Edit()

                        Dim lMaxValue As Long = 0

                        ' Checked first because lReturn + 1 would overflow a Long when the stored
                        ' value is already Long.MaxValue.
                        If lReturn >= Long.MaxValue Then

                            lMaxValue = 1 'Guaranteed to fall down to 1-->Next update.
                        ElseIf Not oCtrlLimits Is Nothing Then
                            'Handled the overflow or reaches the max. point and move it back to the 1.
                            If lReturn >= oCtrlLimits.MaxValue Then
                                lMaxValue = 1 'Guaranteed to fall down to 1-->Next update.
                            End If
                        End If

                        ' A value of 0 here means no wrap was chosen.
                        If lMaxValue = 0 Then lMaxValue = lReturn + 1
                        Me.Fields("NextNo", Nothing) = lMaxValue
                        bRet = Me.Update()
                    Else
                        ' With no row for this type, numbering starts at 1 and the new row holds
                        ' 2, so the next call returns 2.
                        lReturn = 1
                        Me.AddNew()
                        Me.Fields("NextNo", Nothing) = lReturn + 1
                        Me.Fields("ControlNo", Nothing) = eType
                        bRet = Me.Update()
                    End If
                End If

                ' Closed on every attempt so that the next Open reads the row fresh.
                Me.Close()
                iTrySomeMoreTimes = iTrySomeMoreTimes + 1
            End If
        End While
        Return lReturn

    End Function

    ''' <summary>
    ''' Same as the one-argument overload, but a positive lMaxNo adds a cap chosen by the caller.
    ''' With lMaxNo 50, a stored 50 is returned and 51 is written back; the next call sees 51 &gt;
    ''' 50, returns 1 and writes 2. The table limit is still checked afterwards, against the value
    ''' after any cap.
    ''' </summary>
    Public Function NextNumber(ByVal eType As ControlTypes, ByVal lMaxNo As Long) As Long
        Dim iTrySomeMoreTimes As Integer = 0
        Dim bRet As Boolean = False
        Dim lReturn As Long
        Dim oCtrlLimits As cControlLimits = Nothing

        If Not m_CollControlMaxValues Is Nothing AndAlso m_CollControlMaxValues.ContainsKey(eType) Then
            oCtrlLimits = CType(m_CollControlMaxValues.Item(eType), cControlLimits)
        End If

        While Not bRet
            If iTrySomeMoreTimes > 10 Then
                lReturn = 0
                Exit While
            Else
                If Me.Open("Select * from Control Where ControlNo = " & CInt(eType), False) Then
                    If Not Me.EOF Then
                        lReturn = Me.LongValue("NextNo")

                        Me.Edit()

                        ' An lMaxNo of zero or less turns the caller cap off.
                        If lMaxNo > 0 AndAlso lReturn > lMaxNo Then
                            lReturn = 1
                        End If

                        Dim lMaxValue As Long = 0

                        If lReturn >= Long.MaxValue Then

                            lMaxValue = 1 'Guaranteed to fall down to 1-->Next update.
                        ElseIf Not oCtrlLimits Is Nothing Then
                            'Handled the overflow or reaches the max. point and move it back to the 1.
                            If lReturn >= oCtrlLimits.MaxValue Then
                                lMaxValue = 1 'Guaranteed to fall down to 1-->Next update.
                            End If
                        End If

                        If lMaxValue = 0 Then lMaxValue = lReturn + 1
                        Me.Fields("NextNo", Nothing) = lMaxValue
                        bRet = Me.Update()
                    Else
                        lReturn = 1
                        Me.AddNew()
                        Me.Fields("NextNo", Nothing) = lReturn + 1
                        Me.Fields("ControlNo", Nothing) = eType
                        bRet = Me.Update()
                    End If
                End If

                Me.Close()
                iTrySomeMoreTimes = iTrySomeMoreTimes + 1
            End If
        End While
        Return lReturn

    End Function

    ''' <summary>
    ''' Writes lNextNo without any limit check, creating the row if it is missing, so the next
    ''' NextNumber returns lNextNo. Makes up to eleven attempts and returns whether any Update
    ''' succeeded.
    ''' </summary>
    Public Function UpDateNextNo(ByVal eType As ControlTypes, ByVal lNextNo As Long) As Boolean
        Dim iTrySomeMoreTimes As Integer = 0
        Dim bRet As Boolean = False
        While Not bRet
            If iTrySomeMoreTimes > 10 Then
                Exit While
            Else
                If Me.Open("Select * from Control Where ControlNo = " & CInt(eType), False) Then
                    If Not Me.EOF Then
                        Me.Edit()
                    Else
                        Me.AddNew()
                        Me.Fields("ControlNo", Nothing) = eType
                    End If

                    Me.Fields("NextNo", Nothing) = lNextNo
                    bRet = Me.Update()
                End If

                Me.Close()
                iTrySomeMoreTimes = iTrySomeMoreTimes + 1
            End If
        End While

        Return bRet
    End Function

    ''' <summary>
    ''' Reads without writing. It returns the stored NextNo, which is what the one-argument
    ''' NextNumber hands out next, or 1 when no row exists, matching NextNumber's first value. It
    ''' retries only when Open fails, makes at most six attempts, and returns 0 if all of them fail.
    ''' </summary>
    Public Function CurrentNumber(ByVal eType As ControlTypes) As Long
        Dim lCurrent As Long = 0
        Dim bData As Boolean = False
        Dim iTrySomeMoreTimes As Integer = 0
        While 1 = 1
            If Me.Open("Select * from Control Where ControlNo = " & CInt(eType), False) Then
                bData = True

                If Not Me.EOF Then
                    lCurrent = Me.LongValue("NextNo")
                Else
                    lCurrent = 1
                End If

            End If

            Me.Close()

            If bData = True Then Exit While

            iTrySomeMoreTimes = iTrySomeMoreTimes + 1

            If iTrySomeMoreTimes > 5 Then
                Exit While
            End If
        End While

        Return lCurrent
    End Function

    ''' <summary>
    ''' Writes the type's ResetToVal into NextNo, or 1 when the type has no entry in the limits
    ''' table, creating the row if it is missing. It makes up to eleven attempts and reports the
    ''' value and success in a cResetVal.
    ''' </summary>
    Public Function Reset(ByVal eType As ControlTypes) As cResetVal
        Dim cRet As New cResetVal
        cRet.m_lResetVal = 1

        Dim oCtrlLimits As cControlLimits = Nothing

        If Not m_CollControlMaxValues Is Nothing AndAlso m_CollControlMaxValues.ContainsKey(eType) Then
            oCtrlLimits = CType(m_CollControlMaxValues.Item(eType), cControlLimits)
        End If

        ' For entries built by the constructor the stored ControlType always equals its key, so
        ' this check passes whenever an entry was found.
        If Not oCtrlLimits Is Nothing AndAlso oCtrlLimits.ControlType = eType Then
            cRet.m_lResetVal = oCtrlLimits.ResetToVal
        Else
            'Do nothing and use the default reset value of 1 assigned at above. 
        End If


        Dim iTrySomeMoreTimes As Integer = 0
        While 1 = 1
            If Me.Open("Select * from Control Where ControlNo = " & CInt(eType), False) Then

                If Not Me.EOF Then
                    Me.Edit()
                Else
                    Me.AddNew()
                    Me.Fields("ControlNo", Nothing) = eType
                End If
                Me.Fields("NextNo", Nothing) = cRet.m_lResetVal
                cRet.m_bRet = Me.Update()
            End If

            Me.Close()

            ' m_bRet stays False when Open fails, so that case is retried as well.
            If cRet.m_bRet = True Then Exit While

            iTrySomeMoreTimes = iTrySomeMoreTimes + 1
            If iTrySomeMoreTimes > 10 Then
                Exit While
            End If
        End While

        Return cRet
    End Function


End Class
