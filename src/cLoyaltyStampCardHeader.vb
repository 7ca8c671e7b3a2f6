' Defines the data-access class for the stamp card header table, built on cRecordset. The first
' constructor call registers shared field, program and index metadata, and every later instance
' reuses it. Header rows go into a shared dictionary keyed by Offset: Cache fills it by passing
' each row of a full table read through UpdateCache, and FindCache reloads it lazily after
' ClearCache has dropped it. The other methods fill list views and combo boxes, either from the
' Offset and Description columns or from fixed option lists whose ItemData holds enum values from
' cLoyaltyStampCardHeaderRec.
Imports System.Collections.Generic
Imports CustomControl

Public Class cLoyaltyStampCardHeader
    Inherits cRecordset

    ''' <summary>
    ''' Shared fields exist once per class, so this metadata and the cache below are common to all
    ''' instances, and each is built only while it is still Nothing.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' Maps a header's Offset to its cached record. Nothing means not loaded, and then the next
    ''' FindCache reloads the whole table.
    ''' </summary>
    Private Shared m_Cache As Dictionary(Of Long, cLoyaltyStampCardHeaderRec) = Nothing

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
    ''' The Nothing checks make each metadata block run only on the first construction; later
    ''' instances only set TableName.
    ''' </summary>
    Public Sub New()
        Me.TableName = "LoyaltyStampCardHeader"
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eLoyaltyStampCards, "Loyalty Stamp Cards", "frmLoyaltyStampCards", 0, True, False, True, True, False, True, False, False, String.Empty, True, String.Empty)

        End If
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("Offset", cFieldInfo.enumdbFieldType.Int, 0, 6, True, "")
            AddField("Description", cFieldInfo.enumdbFieldType.StringField, 0, 40, False, "")
            AddField("TotalStamps", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            AddField("StampDescription", cFieldInfo.enumdbFieldType.StringField, 0, 40, False, "")
            AddField("MinSpend", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "")
            AddField("Flags1", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            AddField("RewardActiveFrom", cFieldInfo.enumdbFieldType.DateTime, 0, 6, False, "")
            AddField("RewardActiveTo", cFieldInfo.enumdbFieldType.DateTime, 0, 6, False, "")
            AddField("RewardVaildDays", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            AddField("QualifyMethod", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            AddField("MaxRewardsPerQty", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            AddField("MaxRewardMethod", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            AddField("MaxRewardStartOffset", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            AddField("MaxRewardPerVisit", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            AddField("LastUpdated", cFieldInfo.enumdbFieldType.DateTime, 0, 6, False, "")
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            ' Offset is the only indexed column, and it is the key this class uses for sorting,
            ' caching and item data.
            Dim szFields() As String = {"Offset"}
            AddIndex(1, szFields, False)
        End If

    End Sub

    Public Overrides Sub InitProgramView(ByRef objView As RoundedListview, lProgNo As cProgramItems.enumProgramOptions, szFilterField As String, szFilter As String, szAppPath As String)
        Dim objItem As RoundedListview.RoundedListViewItem
        Dim szKey As String
        Dim szFilterStr As String

        objView.ClearItems()

        szFilterStr = MakeFilter(szFilterField, szFilter)
        szKey = "Offset"
        If Open("SELECT Offset,Description FROM " & Me.TableName & szFilterStr & " ORDER BY " & szKey, True) Then
            Do While Not EOF
                ' Rows with an Offset of zero or less are skipped and never appear in the list;
                ' for example, offsets 0, 3 and 7 give two rows, 3 then 7.
                If Fields(szKey) > 0 Then
                    objItem = New RoundedListview.RoundedListViewItem
                    objItem.SubItems(1, 1) = LongValue(szKey)
                    objItem.SubItems(2, 1) = StringValue("Description")
                    ' ItemData keeps the row's Offset, the same key that FindCache takes.
                    objItem.ItemData = Fields(szKey)
                    objView.AddItem(objItem)
                End If
                MoveNext()
            Loop
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Adds two columns, Offset and Description. A non-empty szNoneText puts a row with Offset 0
    ''' ahead of the table rows, and the table rows are all positive because non-positive offsets
    ''' are filtered out.
    ''' </summary>
    Public Sub initCombo(ByVal objCombo As CustomControl.ComboBoxEx, ByVal szNoneText As String)
        Dim szKey As String
        Dim objItem As CustomControl.ComboBoxExItem
        objCombo.AddCol(1, 100)
        objCombo.AddCol(2, 400)
        szKey = "Offset"
        If szNoneText.Length > 0 Then
            objItem = New CustomControl.ComboBoxExItem
            objItem.SubItems(1) = 0
            objItem.SubItems(2) = szNoneText
            objItem.ItemData = 0
            objCombo.Items.Add(objItem)
        End If

        If Open("SELECT Offset,Description FROM " & Me.TableName & " ORDER BY " & szKey, True) Then
            Do While Not EOF
                If LongValue(szKey) > 0 Then
                    objItem = New CustomControl.ComboBoxExItem
                    objItem.SubItems(1) = LongValue(szKey)
                    objItem.SubItems(2) = StringValue("Description")
                    objItem.ItemData = Fields(szKey)
                    objCombo.Items.Add(objItem)
                End If
                MoveNext()
            Loop
            Close()
        End If
    End Sub


    ''' <summary>
    ''' Drops one cache entry given its key as text. An empty, Nothing, non-numeric or non-positive
    ''' key does nothing; for example, "12" removes Offset 12, while "abc" fails CLng, becomes 0 and
    ''' is ignored.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If Not szKey Is Nothing AndAlso szKey.Length > 0 Then
            Dim lID As Long = 0
            Try
                lID = CLng(szKey)
            Catch ex As Exception
                lID = 0
            End Try
            If lID > 0 Then
                If Not m_Cache Is Nothing AndAlso m_Cache.ContainsKey(lID) Then
                    m_Cache.Remove(lID)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Offset of the current row converted to text, which is the form RemoveCacheRec parses back.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return LongValue("Offset")
        End Get
    End Property

    ''' <summary>
    ''' Setting the dictionary to Nothing, rather than only emptying it, makes the next FindCache
    ''' call reload every row through Cache.
    ''' </summary>
    Public Sub ClearCache()
        If Not m_Cache Is Nothing Then
            m_Cache.Clear()
            m_Cache = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Copies the current row into the cache under its Offset. An existing record is reused and
    ''' re-initialised; otherwise a new one is added. Rows with Offset 0 or less are not cached. The
    ''' recordset must already be positioned on a row, as it is inside Cache's loop.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim objRec As cLoyaltyStampCardHeaderRec

        Dim lID As Long = LongValue("Offset")
        If m_Cache Is Nothing Then
            m_Cache = New Dictionary(Of Long, cLoyaltyStampCardHeaderRec)
        End If

        If lID > 0 AndAlso Not m_Cache Is Nothing Then
            If m_Cache.ContainsKey(lID) Then
                objRec = m_Cache(lID)
            Else
                objRec = New cLoyaltyStampCardHeaderRec
                m_Cache.Add(lID, objRec)
            End If
            objRec.InitFromDatabase(Me)
        End If
    End Sub

    ''' <summary>
    ''' Returns the cached header for lOffset, loading the whole table first if the cache is
    ''' Nothing. An unknown offset returns Nothing and does not trigger another load.
    ''' </summary>
    Public Function FindCache(lOffset As Long) As cLoyaltyStampCardHeaderRec

        Dim objRec As cLoyaltyStampCardHeaderRec
        objRec = Nothing

        If m_Cache Is Nothing Then Cache()

        If Not m_Cache Is Nothing Then
            If m_Cache.ContainsKey(lOffset) Then
                objRec = m_Cache(lOffset)
            End If
        End If
        Return objRec
    End Function

    ''' <summary>
    ''' Rebuilds the cache from a full table read and reuses the dictionary if one exists. Each row
    ''' goes through UpdateCache, so the same positive-Offset rule and reuse of existing records
    ''' apply.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Dictionary(Of Long, cLoyaltyStampCardHeaderRec)
        Else
            m_Cache.Clear()
        End If

        If Open("Select * from " & Me.TableName, True) Then
            Do While Not EOF
                UpdateCache()
                MoveNext()
            Loop
        End If
        Close()

    End Sub

    Public Sub InitFlagDescriptions(ByVal szField As String, ByVal objControl As CustomControl.FlagsControl)

        objControl.ClearFlagDescriptions()
        Select Case szField
            Case "Flags1"

        End Select
    End Sub

    ''' <summary>
    ''' Replaces the combo's items with the five max-reward periods, each holding its
    ''' eNumMaxRewardMethod value in ItemData, and selects the first one, "Not Set". BeginUpdate and
    ''' EndUpdate bracket the changes so the control does not repaint for each added item.
    ''' </summary>
    Public Sub initMaxRewardsPeriod(objCombo As CustomControl.ComboBoxEx)
        Dim objItem As CustomControl.ComboBoxExItem
        CType(objCombo, ComboBox).Items.Clear()
        objCombo.AddCol(1, 300)
        CType(objCombo, System.Windows.Forms.ComboBox).BeginUpdate()

        objItem = New CustomControl.ComboBoxExItem
        objItem.SubItems(1) = "Not Set"
        objItem.ItemData = cLoyaltyStampCardHeaderRec.eNumMaxRewardMethod.eNone
        CType(objCombo, ComboBox).Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.SubItems(1) = "Per Day"
        objItem.ItemData = cLoyaltyStampCardHeaderRec.eNumMaxRewardMethod.ePerDay
        CType(objCombo, ComboBox).Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.SubItems(1) = "Per Week"
        objItem.ItemData = cLoyaltyStampCardHeaderRec.eNumMaxRewardMethod.ePerWeek
        CType(objCombo, ComboBox).Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.SubItems(1) = "Per Month"
        objItem.ItemData = cLoyaltyStampCardHeaderRec.eNumMaxRewardMethod.ePerMonth
        CType(objCombo, ComboBox).Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.SubItems(1) = "Per Year"
        objItem.ItemData = cLoyaltyStampCardHeaderRec.eNumMaxRewardMethod.ePerYear
        CType(objCombo, ComboBox).Items.Add(objItem)

        objCombo.SelectedIndex = 0

        CType(objCombo, System.Windows.Forms.ComboBox).EndUpdate()

    End Sub

    ''' <summary>
    ''' Same pattern for the two qualify methods, defaulting to "Per Item". The value to store is
    ''' the enum in ItemData, not the displayed text.
    ''' </summary>
    Public Sub initQualifyMethodCombo(ByVal objCombo As CustomControl.ComboBoxEx)
        Dim objItem As CustomControl.ComboBoxExItem
        CType(objCombo, ComboBox).Items.Clear()
        objCombo.AddCol(1, 300)
        CType(objCombo, System.Windows.Forms.ComboBox).BeginUpdate()

        objItem = New CustomControl.ComboBoxExItem
        objItem.SubItems(1) = "Per Item"
        objItem.ItemData = cLoyaltyStampCardHeaderRec.eNumQualifyMehod.ePerItem
        CType(objCombo, ComboBox).Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.SubItems(1) = "Per Basket"
        objItem.ItemData = cLoyaltyStampCardHeaderRec.eNumQualifyMehod.ePerBasket
        CType(objCombo, ComboBox).Items.Add(objItem)

        objCombo.SelectedIndex = 0

        CType(objCombo, System.Windows.Forms.ComboBox).EndUpdate()

    End Sub
End Class
