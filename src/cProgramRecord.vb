' Two classes live here. cMacroHead is a recordset over the MacroHead table; the first time any
' instance is built, it creates shared schema metadata: one program entry, three fields and one
' index on MacroNo. It also fills Windows Forms and custom list and combo controls. Each list
' filler opens a query ordered by MacroNo, walks rows with MoveNext until EOF, and calls Close
' only when the open succeeded. cMagCardConfigRec holds one magnetic card rule, loaded column by
' column from a recordset row, and offers a match string whose %VLAN% token is replaced per
' register record.
Imports System
Imports System.Windows.Forms
Imports CustomControl

Public Class cMacroHead
    Inherits cRecordset


    ''' <summary>
    ''' These three collections are shared by every instance. They stay Nothing until the first
    ''' constructor call builds them, and after that the overridden properties below return the same
    ''' objects to all instances.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

    Public Enum eSpecialMacroFunctions
        eNONE = 0
        eStoreQuantity = 1
        eApplyQuantity = 2
        eIgnoreQuantity = 3
        ePreviousQuantity = 4
    End Enum

    Public Sub New()
        MyBase.new()
        TableName = "MacroHead"

        ' Each metadata block runs only while its collection is Nothing, so later instances reuse
        ' what the first one built instead of adding duplicate entries.
        If (m_CollProgramInfo Is Nothing) Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eMacros, "Macros", "frmMacros", 0, True, False, True, True, False, True, _
            True, False, String.Empty, True, String.Empty)
        End If
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6)
            AddField("MacroNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True)
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40)
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            ' Index 1 covers MacroNo alone, the same column the list fillers sort by.
            Dim szFields() As String = {"MacroNo"}
            AddIndex(1, szFields, False)
        End If

    End Sub

    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property
    Public Overrides ReadOnly Property ProgramInfo() As cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property
    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property
    ''' <summary>
    ''' This override is empty, so this record type keeps nothing in a cache.
    ''' </summary>
    Public Overrides Sub UpdateCache()

    End Sub
    ''' <summary>
    ''' Clearing first lets the combo be filled again without duplicates. Each item carries an
    ''' eSpecialMacroFunctions value, and the EndUpdate at the end pairs with this BeginUpdate.
    ''' </summary>
    Public Sub InitSpecialFunctionsCombo(ByVal objCombo As ComboBoxEx)
        objCombo.BeginUpdate()
        objCombo.Items.Clear()
        objCombo.AddCol(1, 600)
        Dim objItem As New ComboBoxExItem("None", eSpecialMacroFunctions.eNONE)
        objCombo.Items.Add(objItem)
        objItem = New ComboBoxExItem("Store Quantity", eSpecialMacroFunctions.eStoreQuantity)
        objCombo.Items.Add(objItem)
        objItem = New ComboBoxExItem("Apply Quantity", eSpecialMacroFunctions.eApplyQuantity)
        objCombo.Items.Add(objItem)
        objItem = New ComboBoxExItem("Ignore Quantity", eSpecialMacroFunctions.eIgnoreQuantity)
        objCombo.Items.Add(objItem)
        objItem = New ComboBoxExItem("Previous Quantity", eSpecialMacroFunctions.ePreviousQuantity)
        objCombo.Items.Add(objItem)

        objCombo.EndUpdate()

    End Sub
    ''' <summary>
    ''' The values are not contiguous and not in display order: 4, 7 and 8 are absent, and 21 comes
    ''' before 15. Callers must therefore match items by value, not by position. Unlike
    ''' InitSpecialFunctionsCombo, this filler does not wrap its work in BeginUpdate and EndUpdate.
    ''' </summary>
    Public Sub InitMacroCombo(ByRef objComboEx As CustomControl.ComboBoxEx)
        objComboEx.Items.Clear()
        objComboEx.AddCol(1, 500)
        objComboEx.Items.Add(New ComboBoxExItem("Unassigned", 0))
        objComboEx.Items.Add(New ComboBoxExItem("Plu", 1))
        objComboEx.Items.Add(New ComboBoxExItem("FunctionKey", 2))
        objComboEx.Items.Add(New ComboBoxExItem("Keyboard Change", 3))
        objComboEx.Items.Add(New ComboBoxExItem("Media", 5))
        objComboEx.Items.Add(New ComboBoxExItem("Adjustment", 6))
        objComboEx.Items.Add(New ComboBoxExItem("Modifier", 9))
        objComboEx.Items.Add(New ComboBoxExItem("QSR Keyboard Change", 21))
        objComboEx.Items.Add(New ComboBoxExItem("Page Keys", 15))
        objComboEx.Items.Add(New ComboBoxExItem("Special Operations", 98))
    End Sub

    Public Overloads Sub InitListView(ByVal objView As ListView)
        objView.BeginUpdate()
        objView.Items.Clear()

        ' OrderBy is instance state, so it also applies to later Find calls made on this same
        ' object.
        OrderBy = "MacroNo"

        ' Find with empty criteria returns every row, including rows whose MacroNo is zero or
        ' below, which the other two fillers skip. Close runs only when Find succeeded.
        If Find(String.Empty, True) Then
            While Not EOF
                Dim item As ListViewItem = New ListViewItem()
                item.Text = Fields("MacroNo")
                ' MacroNo is stored both as the visible text and as the Tag, so a selected item
                ' yields its macro number directly.
                item.Tag = Fields("MacroNo")
                item.SubItems.Add(Fields("Description"))
                objView.Items.Add(item)
                MoveNext()
            End While
            Close()
        End If
        objView.EndUpdate()
    End Sub
    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
        objView.ClearItems()
        Dim item As CustomControl.RoundedListview.RoundedListViewItem
        ' Whatever MakeFilter returns is spliced as-is between the table name and ORDER BY in the
        ' SQL text built below.
        Dim szFilter2 As String = MakeFilter(szFilterField, szFilter)
        Dim OrderField As String = "MacroNo"

        If Open("SELECT MacroNo,Description FROM " & TableName & szFilter2 & " ORDER BY " & OrderField, True) Then
            While Not EOF
                ' Rows with MacroNo of zero or less are skipped. For example, rows numbered 0, 3
                ' and 7 produce only the items 3 and 7.
                If Fields(OrderField) > 0 Then
                    item = New CustomControl.RoundedListview.RoundedListViewItem
                    item.Item(1, 1) = Fields(OrderField)
                    item.Item(2, 1) = Fields("Description")
                    item.ItemData = Fields(OrderField)
                    objView.AddItem(item)
                End If
                MoveNext()
            End While
            Close()
        End If
    End Sub

    Public Overloads Function InitListView(ByVal objView As ListBoxEx) As Boolean
        objView.Items.Clear()
        ' This query has no filter and omits the True second argument that InitProgramView passes
        ' to Open.
        If Open("SELECT MacroNo,Description FROM " & TableName & " ORDER BY MacroNo") Then
            While Not EOF
                ' The same rule as InitProgramView applies: MacroNo must be above zero for a row
                ' to become an item, and ItemData holds that number.
                If Me.Fields("MacroNo") > 0 Then
                    Dim item As New ListBoxEx.ListBoxExItem
                    item.Item(1, 1) = Me.Fields("MacroNo")
                    item.Item(2, 1) = Me.Fields("Description")

                    item.ItemData = Me.Fields("MacroNo")
                    objView.Items.Add(item)
                End If
                MoveNext()
            End While
            Close()
        Else
            ' A failed Open returns False; an empty list still returns True.
            Return False
        End If

        Return True
    End Function


End Class
Public Class cMagCardConfigRec
    ' specific configuration rules for Mag Card reading.
    ' If a card matches a rule then that section of data is extraced and matched to the field.
    Public m_lRuleNo As Long
    ''' <summary>
    ''' The public fields mirror the table columns one for one, and InitFromDatabase fills them. The
    ''' match string is private and can change only through that load.
    ''' </summary>
    Public m_szDescription As String = String.Empty
    Public m_eRuleType As cMagCardConfig.eNumCardTypes
    Private m_szContainsString As String = String.Empty

    Public m_lStartCheck As Integer
    Public m_lEndCheck As Integer
    Public m_lTrackNo As Integer ' This field is really surplus now as it replaces the m_stStripe.
    Public m_lTrackForOffset As Integer
    Public m_lOffsetStart As Integer
    Public m_lOffsetEnd As Integer
    Public m_eReaderType As cKeyboardWedge.ReaderTypes
    Public m_lTrackForOffset2 As Integer
    Public m_lOffsetStart2 As Integer
    Public m_lOffsetEnd2 As Integer
    Public m_bRuleDisabled As Boolean = False
    Public m_lOffsetRangeFrom As Long = 0
    Public m_lOffsetRangeTo As Long = 0

    ' Used to extract a Vlan number from a Mag card - that way we can track staff.
    Public m_lTrackForVlan As Integer = 0
    Public m_lVlanStart As Integer = 0
    Public m_lVlanEnd As Integer = 0

    ' Change concerned with unpacking a datestamp from bank cards.
    Public m_lFixedLengthOf As Integer = 0 ' If not 0 it will skip #, : and find the length specified.

    ''' <summary>
    ''' This is the default property, so rec(ecrRec) returns the match string with every %VLAN%
    ''' replaced by that record's VLan. For example, "ID%VLAN%" with VLan 12 gives "ID12". Passing
    ''' Nothing returns the stored text unchanged.
    ''' </summary>
    Default Public ReadOnly Property ContainsString(ByVal objecrRec As cECRRec) As String
        Get
            Dim szRetVal As String
            szRetVal = m_szContainsString
            If Not (objecrRec Is Nothing) Then
                szRetVal = szRetVal.Replace("%VLAN%", objecrRec.VLan.ToString)
            End If
            Return szRetVal
        End Get
    End Property
    ''' <summary>
    ''' This returns the stored match string with no token replacement, and maps Nothing to an empty
    ''' string.
    ''' </summary>
    Public ReadOnly Property ContainsStringOnly() As String
        Get
            If m_szContainsString Is Nothing Then Return String.Empty
            Return m_szContainsString
        End Get
    End Property
    ''' <summary>
    ''' Each field is read by its column name from the current row of dbRec, so the row must already
    ''' be positioned before this call.
    ''' </summary>
    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        m_lRuleNo = dbRec.LongValue("RuleNo")
        m_szDescription = dbRec.StringValue("Description")
        ' LongValue results are assigned straight to the enum and to the Integer fields through
        ' implicit conversion.
        m_eRuleType = dbRec.LongValue("RuleType")
        m_szContainsString = dbRec.StringValue("ContainsString")
        m_lStartCheck = dbRec.LongValue("StartCheck")
        m_lEndCheck = dbRec.LongValue("EndCheck")
        m_lTrackNo = dbRec.LongValue("TrackNo")
        m_lTrackForOffset = dbRec.LongValue("TrackForOffset")
        m_lOffsetStart = dbRec.LongValue("OffsetStartCheck")
        m_lOffsetEnd = dbRec.LongValue("OffsetEndCheck")
        m_eReaderType = dbRec.LongValue("ReaderType")
        m_lTrackForOffset2 = dbRec.LongValue("TrackForOffset2")
        m_lOffsetStart2 = dbRec.LongValue("OffsetStartCheck2")
        m_lOffsetEnd2 = dbRec.LongValue("OffsetEndCheck2")
        ' RuleDisabled is the only column read as a Boolean.
        m_bRuleDisabled = dbRec.BoolValue("RuleDisabled")
        m_lOffsetRangeFrom = dbRec.LongValue("OffsetRangeFrom")
        m_lOffsetRangeTo = dbRec.LongValue("OffsetRangeTo")

        ' These three columns fill the VLAN extraction fields, which keep their default of 0 until
        ' this load runs.
        m_lTrackForVlan = dbRec.LongValue("TrackForVLAN")
        m_lVlanStart = dbRec.LongValue("VLANStartCheck")
        m_lVlanEnd = dbRec.LongValue("VLANEndCheck")
        m_lFixedLengthOf = dbRec.LongValue("FixedLengthOf")
    End Sub

End Class
