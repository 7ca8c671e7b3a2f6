' Loads and caches reward rows that tie an adjustment to a stamp position, grouped in a shared
' Hashtable by Offset with one cCacheRec per Offset. Cache fills the table by passing every row
' through UpdateCache, FindCache returns a group, and GetRewards picks the adjustments for one
' stamp position. cLoyaltyStampCardRewardsRec turns a row into text through the adjustments cache.
Imports System.Collections
Imports System.Collections.Generic
Imports CustomControl

Public Class cLoyaltyStampCardRewardsRec
    Public m_lOffset As Long        'Offset
    Public m_iStampPos As Integer   'Stamp Position
    Public m_lAdjustmentNo As Long  'Adjustment

    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        m_lOffset = dbRec.LongValue("Offset")
        m_iStampPos = dbRec.IntValue("StampPos")
        m_lAdjustmentNo = dbRec.LongValue("Adjustment")
    End Sub

    ''' <summary>
    ''' Returns the cached adjustment's description, or "Adjustment " and the number when it is not
    ''' found, for example "Adjustment 12".
    ''' </summary>
    Public ReadOnly Property GetItemDesc() As String
        Get
            Dim objAdjust As cAdjustmentsItem
            Dim objAdjustTab As New cAdjustments
            objAdjust = objAdjustTab.FindCache(m_lAdjustmentNo)
            If Not objAdjust Is Nothing Then
                GetItemDesc = objAdjust.Description(False)
            Else
                GetItemDesc = "Adjustment " & m_lAdjustmentNo
            End If

        End Get
    End Property

End Class

Public Class cLoyaltyStampCardRewards
    Inherits cRecordset

    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' Maps an Offset to its cCacheRec. It is created at declaration, so FindCache reloads only if
    ''' it has been set to Nothing, and Cache must be called to fill it.
    ''' </summary>
    Private Shared m_Cache As New Hashtable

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
        Me.TableName = "LoyaltyStampCardRewards"
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eLoyaltyStampCards, "Loyalty Stamp Cards", "frmLoyaltyStampCards", 0, True, False, True, True, True, True, False, False, String.Empty, True, String.Empty)

        End If
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("Offset", cFieldInfo.enumdbFieldType.Int, 0, 10, True, "")
            AddField("StampPos", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            AddField("Adjustment", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "")

        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            Dim szFields() As String = {"Offset"}
            AddIndex(1, szFields, False)
        End If

    End Sub

    ''' <summary>
    ''' Adds the current row to its Offset's group and creates the group if needed. AddItem ignores
    ''' a row whose stamp position and adjustment are already present, so the earlier values stay.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim objData As cCacheRec
        Dim objRec As cLoyaltyStampCardRewardsRec
        Dim lOffset As Long = LongValue("Offset")

        If m_Cache.ContainsKey(lOffset) Then
            objData = m_Cache(lOffset)
        Else
            objData = New cCacheRec(lOffset)
            m_Cache.Add(lOffset, objData)
        End If
        objRec = New cLoyaltyStampCardRewardsRec
        objRec.InitFromDatabase(Me)
        objData.AddItem(objRec)
    End Sub

    ''' <summary>
    ''' Drops one Offset's group, which stays absent from FindCache results until Cache rebuilds
    ''' everything.
    ''' </summary>
    Public Sub ClearCache(ByVal lOffset As Long)
        If Not m_Cache Is Nothing Then
            If m_Cache.ContainsKey(lOffset) Then
                m_Cache.Remove(lOffset)
            End If
        End If
    End Sub

    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If

        If Open("Select * from " & Me.TableName & " Order By Offset", True) Then
            Do While Not EOF
                UpdateCache()
                MoveNext()
            Loop
        End If
        Close()
    End Sub

    ''' <summary>
    ''' Returns the group for lOffset, or Nothing when no row had that Offset at the last Cache.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Long) As cCacheRec
        If m_Cache Is Nothing Then
            Cache()
        End If

        If m_Cache.ContainsKey(lOffset) Then
            FindCache = m_Cache(lOffset)
        Else
            FindCache = Nothing
        End If
    End Function


    Public Class cCacheRec
        Private m_lOffset As Long
        Private m_arrItems As New Hashtable

        Public Sub New(ByVal lOffset As Long)
            m_lOffset = lOffset
        End Sub

        Public ReadOnly Property GetRecords() As Hashtable
            Get
                Return m_arrItems.Clone
            End Get
        End Property

        ''' <summary>
        ''' Scans every row and returns a new Hashtable of those at iStampPos, keyed by adjustment
        ''' number. For example, rows "5:12", "5:13" and "10:12" with iStampPos 5 give keys 12 and
        ''' 13. No match gives an empty table, not Nothing.
        ''' </summary>
        Public Function GetRewards(ByVal iStampPos As Integer) As Hashtable
            Dim objRec As cLoyaltyStampCardRewardsRec
            Dim arr As New Hashtable
            For Each objHash As DictionaryEntry In m_arrItems
                objRec = objHash.Value
                If objRec.m_iStampPos = iStampPos Then
                    If Not arr.ContainsKey(objRec.m_lAdjustmentNo) Then
                        arr.Add(objRec.m_lAdjustmentNo, objRec)
                    End If
                End If
            Next
            Return arr
        End Function

        Public Sub AddItem(ByVal objRec As cLoyaltyStampCardRewardsRec)
            ' Keying on both position and adjustment lets one adjustment appear at several
            ' positions, while a repeat at the same position is dropped.
            Dim szKey As String = objRec.m_iStampPos & ":" & objRec.m_lAdjustmentNo
            If Not m_arrItems.ContainsKey(szKey) Then
                m_arrItems.Add(szKey, objRec)
            End If
        End Sub
    End Class
End Class
