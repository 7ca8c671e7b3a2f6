' Describes pager transmitter configurations stored in the PagerTypes table and supplies the
' option lists the configuration screens show. Shared helpers fill combo boxes with comms, device
' and alert-mode choices, and each item's ItemData carries the enum value. The alert-mode list
' depends on the chosen device type. Instances act as recordsets over the table: the constructor
' builds shared field, program and index metadata once, and the list methods query offset and
' description. The cache methods load full rows into cPagerTypesRec objects held in one shared
' Hashtable keyed by the Long PagerTypeOffset, which FindCache loads on first use.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports EposDecisionData


Public Class cPagerTypes
    Inherits cRecordset
    ''' <summary>
    ''' Values are saved as numbers in the CommsType column and cast back by InitFromDatabase, so
    ''' renumbering members would change the meaning of existing rows.
    ''' </summary>
    Public Enum ePagerCommsType
        eNone = 0
        eRS232 = 1
        eTCPIP = 2
    End Enum

    ''' <summary>
    ''' Stored as a number in the DeviceType column and used by InitPagerModeCombo to decide which
    ''' alert modes are offered.
    ''' </summary>
    Public Enum ePagerDeviceType
        eNone = 0
        eLRSStarPager = 1
        eLRSCoasterPager = 2
        eLRSTextPager = 3
        eLRSTableTracker = 4
    End Enum

    ''' <summary>
    ''' The Parity, StopBits and Handshake columns are read straight into these enums, so stored
    ''' numbers map to members by value; VB keeps a number with no matching member as is rather than
    ''' rejecting it.
    ''' </summary>
    Public Enum eParity
        None = 0
        Odd = 1
        Even = 2
        Mark = 3
        Space = 4
    End Enum

    Public Enum eStopBits
        None = 0
        One = 1
        Two = 2
        OnePointFive = 3
    End Enum

    Public Enum eHandShake
        None = 0
        XOnXOff = 1
        RequestToSend = 2
        RequestToSendXOnXOff = 3
    End Enum

    ''' <summary>
    ''' Internal grouping used only by InitPagerModeCombo to choose which alert modes a device type
    ''' offers; it is not one of the stored fields.
    ''' </summary>
    Public Enum eMode
        eNone
        eGuestPager
        eStaffPager
    End Enum

    ''' <summary>
    ''' Members after eNone take implicit values 1 to 9 in order, and VibeBeep3 is set explicitly to
    ''' 11, so 10 has no member; PagerModeNo translates these numbers into a separate set of codes.
    ''' </summary>
    Public Enum ePagerMode
        eNone = 0
        Flash1Sec
        Flash30Sec
        Flash5Min
        Glow15Times
        Vibe1
        Vibe2
        Vibe3
        VibeBeep1
        VibeBeep2
        VibeBeep3 = 11
    End Enum

    ''' <summary>
    ''' The display text can change freely, but ItemData carries the ePagerCommsType value that
    ''' belongs in the CommsType column.
    ''' </summary>
    Public Shared Sub InitPagerCommsType(ByVal objCombo As CustomControl.ComboBoxEx)

        Dim objItem As CustomControl.ComboBoxExItem
        ' Clearing first lets the combo be refilled without stacking duplicate items.
        objCombo.Items.Clear()
        objCombo.AddCol(1, 500)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "None"
        objItem.ItemData = cPagerTypes.ePagerCommsType.eNone
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "RS232 - Serial"
        objItem.ItemData = cPagerTypes.ePagerCommsType.eRS232
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "TCP/IP"
        objItem.ItemData = cPagerTypes.ePagerCommsType.eTCPIP
        objCombo.Items.Add(objItem)

    End Sub

    ''' <summary>
    ''' Rebuilds the alert-mode list for one device type, so callers must call it again whenever the
    ''' device type selection changes. None is always the first entry, coaster pagers add the four
    ''' flash and glow modes, and star pagers add the six vibrate modes. Text pagers, table trackers
    ''' and eNone get only None.
    ''' </summary>
    Public Shared Sub InitPagerModeCombo(ByVal objCombo As CustomControl.ComboBoxEx, _
                                         ByVal ePagerType As ePagerDeviceType)

        Dim objItem As CustomControl.ComboBoxExItem
        ' This local shares its name with the eMode enum, so later references qualify the enum
        ' with cPagerTypes to name it unambiguously.
        Dim eMode As eMode = eMode.eNone

        objCombo.Items.Clear()
        objCombo.AddCol(1, 500)


        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "None"
        objItem.ItemData = cPagerTypes.ePagerMode.eNone
        objCombo.Items.Add(objItem)

        ' Any device type not listed here leaves eMode at eNone, so an unknown stored number
        ' yields a list holding only None.
        Select Case ePagerType
            Case cPagerTypes.ePagerDeviceType.eLRSCoasterPager
                eMode = cPagerTypes.eMode.eGuestPager
            Case cPagerTypes.ePagerDeviceType.eLRSStarPager
                eMode = cPagerTypes.eMode.eStaffPager
            Case cPagerTypes.ePagerDeviceType.eLRSTextPager
                eMode = cPagerTypes.eMode.eNone 'Does not wok with a text paager
            Case cPagerTypes.ePagerDeviceType.eLRSTableTracker
                eMode = cPagerTypes.eMode.eNone
        End Select


        ' Example: ePagerType eLRSStarPager sets eStaffPager, and the combo ends up with None,
        ' Vibe1, Vibe2, Vibe3, VibeBeep1, VibeBeep2 and VibeBeep3, with ItemData 0, 5, 6, 7, 8, 9
        ' and 11.
        Select Case eMode
            Case cPagerTypes.eMode.eGuestPager
                objItem = New CustomControl.ComboBoxExItem
                objItem.Item(1) = "Flash1Sec"
                objItem.ItemData = cPagerTypes.ePagerMode.Flash1Sec
                objCombo.Items.Add(objItem)

                objItem = New CustomControl.ComboBoxExItem
                objItem.Item(1) = "Flash30Sec"
                objItem.ItemData = cPagerTypes.ePagerMode.Flash30Sec
                objCombo.Items.Add(objItem)

                objItem = New CustomControl.ComboBoxExItem
                objItem.Item(1) = "Flash5Min"
                objItem.ItemData = cPagerTypes.ePagerMode.Flash5Min
                objCombo.Items.Add(objItem)

                objItem = New CustomControl.ComboBoxExItem
                objItem.Item(1) = "Glow15Times"
                objItem.ItemData = cPagerTypes.ePagerMode.Glow15Times
                objCombo.Items.Add(objItem)

            Case cPagerTypes.eMode.eStaffPager
                objItem = New CustomControl.ComboBoxExItem
                objItem.Item(1) = "Vibe1"
                objItem.ItemData = cPagerTypes.ePagerMode.Vibe1
                objCombo.Items.Add(objItem)

                objItem = New CustomControl.ComboBoxExItem
                objItem.Item(1) = "Vibe2"
                objItem.ItemData = cPagerTypes.ePagerMode.Vibe2
                objCombo.Items.Add(objItem)

                objItem = New CustomControl.ComboBoxExItem
                objItem.Item(1) = "Vibe3"
                objItem.ItemData = cPagerTypes.ePagerMode.Vibe3
                objCombo.Items.Add(objItem)

                objItem = New CustomControl.ComboBoxExItem
                objItem.Item(1) = "VibeBeep1"
                objItem.ItemData = cPagerTypes.ePagerMode.VibeBeep1
                objCombo.Items.Add(objItem)


                objItem = New CustomControl.ComboBoxExItem
                objItem.Item(1) = "VibeBeep2"
                objItem.ItemData = cPagerTypes.ePagerMode.VibeBeep2
                objCombo.Items.Add(objItem)


                objItem = New CustomControl.ComboBoxExItem
                objItem.Item(1) = "VibeBeep3"
                objItem.ItemData = cPagerTypes.ePagerMode.VibeBeep3
                objCombo.Items.Add(objItem)


        End Select


    End Sub

    ''' <summary>
    ''' Lists every ePagerDeviceType member, including None, in enum order; ItemData holds the
    ''' number that belongs in the DeviceType column.
    ''' </summary>
    Public Shared Sub InitPagerTypeCombo(ByVal objCombo As CustomControl.ComboBoxEx)

        Dim objItem As CustomControl.ComboBoxExItem
        objCombo.Items.Clear()
        objCombo.AddCol(1, 500)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "None"
        objItem.ItemData = cPagerTypes.ePagerDeviceType.eNone
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "LRS Star Pager"
        objItem.ItemData = cPagerTypes.ePagerDeviceType.eLRSStarPager
        objCombo.Items.Add(objItem)


        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "LRS Coaster Pager"
        objItem.ItemData = cPagerTypes.ePagerDeviceType.eLRSCoasterPager
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "LRS Text Pager"
        objItem.ItemData = cPagerTypes.ePagerDeviceType.eLRSTextPager
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "LRS Table Tracker"
        objItem.ItemData = cPagerTypes.ePagerDeviceType.eLRSTableTracker
        objCombo.Items.Add(objItem)

    End Sub


    ''' <summary>
    ''' Shared so every instance reuses one copy of the metadata; the constructor fills each
    ''' collection only while it is still Nothing.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection


    ''' <summary>
    ''' These overrides return the shared collections, so every instance exposes the same metadata
    ''' through the base type.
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
    ''' Table names are set on every instance. The program, field and index metadata are built only
    ''' on the first construction, because each block runs only while its shared collection is
    ''' Nothing.
    ''' </summary>
    Sub New()

        MyBase.New()
        Me.TableName = "PagerTypes"
        Me.RenvaDexTableName = "PagerTypes"

        If (m_CollProgramInfo Is Nothing) Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.ePagerTypes, "PagerTypes", "frmPagerTypes", 0, True, False, True, True, False, True, True, False, "", True, "")
        End If


        If (m_FieldInfo Is Nothing) Then
            m_FieldInfo = New cCollection
            ' ID is declared as the key field, but PagerTypeOffset is the only field given True in
            ' the fifth argument and the only indexed column. Every query, list and cache method
            ' here identifies a row by PagerTypeOffset.
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, "")
            AddField("PagerTypeOffset", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "")
            AddField("DeviceType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")
            AddField("CommsType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")
            AddField("AttachedToDevice", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")
            AddField("BaudRate", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")
            AddField("Parity", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")
            AddField("StopBits", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")
            AddField("Handshake", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")
            AddField("DataBits", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")
            AddField("IPAddress", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "")
            AddField("USBPort", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")
            AddField("DTREnable", cFieldInfo.enumdbFieldType.BitField, 0, 6, False, "")
            AddField("RTSEnable", cFieldInfo.enumdbFieldType.BitField, 0, 6, False, "")
            AddField("ComPort", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            AddField("SystemID", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            AddField("PagerMode", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            AddField("Token", cFieldInfo.enumdbFieldType.nVarCharField, 0, 60, False, "")
        End If


        ' ReDim Indexes(0) gives a one-element array in VB, so index 1 covers the single column
        ' PagerTypeOffset.
        If (m_CollIndexes Is Nothing) Then
            m_CollIndexes = New cCollection
            Dim Indexes() As String
            ReDim Indexes(0)
            Indexes(0) = "PagerTypeOffset"
            AddIndex(1, Indexes, False)
        End If

    End Sub

    ''' <summary>
    ''' Fills a standard ListView with offset and description for every row, including offset 0;
    ''' InitProgramView and the ListBoxEx overload skip offsets of 0 or less.
    ''' </summary>
    Public Sub InitListView(ByVal objView As System.Windows.Forms.ListView)

        Dim objItem As System.Windows.Forms.ListViewItem

        ' BeginUpdate here and EndUpdate at the end suppress repainting while items are added.
        ' EndUpdate sits outside the If, so it also runs when Open returns False.
        objView.BeginUpdate()
        objView.Items.Clear()

        Me.OrderBy = "PagerTypeOffset"

        If (Me.Open("SELECT PagerTypeOffset,Description FROM " & Me.TableName & " ORDER BY PagerTypeOffset", True)) Then

            While (Not Me.EOF)

                objItem = New System.Windows.Forms.ListViewItem
                ' Option Strict Off lets the Long offset be assigned to Text as a string, while
                ' Tag keeps the numeric value for callers to read back.
                objItem.Text = Me.LongValue("PagerTypeOffset")
                objItem.Tag = Me.LongValue("PagerTypeOffset")
                objItem.SubItems.Add(Me.StringValue("Description"))
                objView.Items.Add(objItem)

                Me.MoveNext()
            End While

            Me.Close()
        End If

        objView.EndUpdate()

    End Sub


    ''' <summary>
    ''' Fills a two-column combo with offset and description. When szAllText is non-empty, a leading
    ''' row with ItemData 0 is added first, so a selected ItemData of 0 refers to that row unless
    ''' the table itself holds offset 0.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, ByVal szAllText As String)

        Dim objItem As CustomControl.ComboBoxExItem
        objCombo.Items.Clear()
        objCombo.AddCol(1, 30)
        objCombo.AddCol(2, 120)

        If szAllText <> "" Then
            objItem = New CustomControl.ComboBoxExItem
            objItem.Item(1) = "0"
            objItem.Item(2) = szAllText
            objItem.ItemData = 0
            objCombo.Items.Add(objItem)
        End If

        If (Me.Open("SELECT PagerTypeOffset,Description FROM " & Me.TableName & " ORDER BY PagerTypeOffset", True)) Then

            While (Not Me.EOF)

                objItem = New CustomControl.ComboBoxExItem
                objItem.Item(1) = Me.LongValue("PagerTypeOffset")
                objItem.Item(2) = Me.StringValue("Description")
                objItem.ItemData = Me.LongValue("PagerTypeOffset")
                objCombo.Items.Add(objItem)

                Me.MoveNext()
            End While

        End If

        ' Close is outside the If, so it runs whether or not Open succeeded.
        Me.Close()

    End Sub


    ''' <summary>
    ''' Fills the generic program list view from the optional filter, showing only rows whose offset
    ''' is positive.
    ''' </summary>
    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)

        Dim objItem As CustomControl.RoundedListview.RoundedListViewItem

        objView.ClearItems()

        ' The filter text is concatenated straight after the table name and before ORDER BY, so it
        ' must be empty or start with its own space and WHERE clause.
        Dim szWhere As String = Me.MakeFilter(szFilterField, szFilter)
        Dim szSort As String

        szSort = "PagerTypeOffset"

        If (Me.Open("SELECT PagerTypeOffset,Description FROM " & Me.TableName & szWhere & " ORDER BY " & szSort, True)) Then

            While (Not Me.EOF)
                ' Offsets of 0 or below are left out, so such a row can exist in the table without
                ' appearing in this view.
                If (Me.LongValue(szSort) > 0) Then
                    objItem = New CustomControl.RoundedListview.RoundedListViewItem
                    objItem.Item(1) = Me.LongValue(szSort)
                    objItem.Item(2) = Me.StringValue("Description")
                    objItem.ItemData = Me.LongValue(szSort)
                    objView.AddItem(objItem)
                End If
                Me.MoveNext()
            End While

            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' ListBoxEx version of the list, with the same query and the same skipping of non-positive
    ''' offsets. It returns True whether or not Open succeeded.
    ''' </summary>
    Public Function InitListView(ByVal objView As CustomControl.ListBoxEx) As Boolean

        Dim objItem As CustomControl.ListBoxEx.ListBoxExItem

        objView.Items.Clear()

        If (Me.Open("SELECT PagerTypeOffset,Description FROM " & Me.TableName & " ORDER BY PagerTypeOffset", True)) Then

            While (Not Me.EOF)
                If (Me.LongValue("PagerTypeOffset") > 0) Then
                    objItem = New CustomControl.ListBoxEx.ListBoxExItem
                    ' Column 1 holds the offset and column 2 the description, each passed with a
                    ' second argument of 1.
                    objItem.Item(1, 1) = Me.LongValue("PagerTypeOffset")
                    objItem.Item(2, 1) = Me.StringValue("Description")
                    objItem.ItemData = Me.LongValue("PagerTypeOffset")
                    objView.Items.Add(objItem)
                End If
                Me.MoveNext()
            End While

            Me.Close()
        End If

        Return True

    End Function

    ''' <summary>
    ''' In-memory copy of one PagerTypes row, filled by InitFromDatabase and held in the shared
    ''' cache under its offset. Most fields are public, while SystemID, PagerMode and Token are
    ''' reached through properties.
    ''' </summary>
    Public Class cPagerTypesRec
        Public m_lPagerTypeOffset As Long
        Public m_szDescription As String
        Public m_eDeviceType As ePagerDeviceType
        Public m_eCommsType As ePagerCommsType
        Public m_iAttachedToDevice As Integer
        Public m_iBaudRate As Integer
        Public m_eParity As eParity
        Public m_eStopBits As eStopBits
        Public m_eHandshake As eHandShake
        Public m_iDataBits As Integer
        Public m_szIPAddress As String
        Public m_iUSBPort As Integer
        Public m_iCDPort As Integer
        Public m_bDTREnable As Boolean
        Public m_bRTSEnable As Boolean
        Public m_iComPort As Integer
        Private m_iSystemID As Integer
        Private m_ePagerMode As ePagerMode
        Private m_szToken As String

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Returns an empty string in place of Nothing, so callers can use the value without a null
        ''' check.
        ''' </summary>
        Public Property Token() As String
            Get
                If (m_szToken Is Nothing) Then
                    Return ""
                Else
                    Return m_szToken
                End If
            End Get
            Set(ByVal Value As String)
                m_szToken = Value
            End Set
        End Property

        ''' <summary>
        ''' Maps the stored PagerMode to a different code, and guest and staff modes share codes:
        ''' Flash1Sec and Vibe1 both give 10, Flash30Sec and Vibe2 both give 1, and Flash5Min and
        ''' Vibe3 both give 2. A value with no Case, such as 10, falls out of the Select and the
        ''' property returns Integer's default of 0. Example: PagerMode 9 (VibeBeep2) gives 12.
        ''' </summary>
        Public ReadOnly Property PagerModeNo() As Integer
            Get

                Select Case m_ePagerMode
                    Case cPagerTypes.ePagerMode.eNone
                        Return 0
                    Case cPagerTypes.ePagerMode.Flash1Sec
                        Return 10
                    Case cPagerTypes.ePagerMode.Flash30Sec
                        Return 1
                    Case cPagerTypes.ePagerMode.Flash5Min
                        Return 2
                    Case cPagerTypes.ePagerMode.Glow15Times
                        Return 7
                    Case cPagerTypes.ePagerMode.Vibe1
                        Return 10
                    Case cPagerTypes.ePagerMode.Vibe2
                        Return 1
                    Case cPagerTypes.ePagerMode.Vibe3
                        Return 2
                    Case cPagerTypes.ePagerMode.VibeBeep1
                        Return 11
                    Case cPagerTypes.ePagerMode.VibeBeep2
                        Return 12
                    Case cPagerTypes.ePagerMode.VibeBeep3
                        Return 13
                End Select

            End Get
        End Property

        Public Property PagerMode() As ePagerMode
            Get
                Return m_ePagerMode
            End Get
            Set(ByVal value As ePagerMode)
                m_ePagerMode = value
            End Set
        End Property

        Public Property SystemID() As Integer
            Get
                Return m_iSystemID
            End Get
            Set(ByVal Value As Integer)
                m_iSystemID = Value
            End Set
        End Property

        ''' <summary>
        ''' Like Token, it never returns Nothing; an unset address reads as an empty string.
        ''' </summary>
        Public Property ipAddress() As String
            Get
                If (m_szIPAddress Is Nothing) Then
                    Return ""
                Else
                    Return m_szIPAddress
                End If
            End Get
            Set(ByVal Value As String)
                m_szIPAddress = Value
            End Set
        End Property

        ''' <summary>
        ''' Falls back to a generated name when the stored description is Nothing or empty; for
        ''' example, offset 3 reads as "Pager Type 3". The setter stores the value unchanged, so the
        ''' fallback applies only on read.
        ''' </summary>
        Public Property Description() As String
            Get
                If (m_szDescription Is Nothing) Then
                    Return "Pager Type " & m_lPagerTypeOffset
                Else
                    If (m_szDescription.Length = 0) Then
                        Return "Pager Type " & m_lPagerTypeOffset
                    Else
                        Return m_szDescription
                    End If
                End If
            End Get
            Set(ByVal Value As String)
                m_szDescription = Value
            End Set
        End Property

        ''' <summary>
        ''' Copies the current row of dbRec, which must be positioned on a row that includes all
        ''' these columns; Cache ensures this by selecting every column. Under Option Strict Off the
        ''' Long values are narrowed implicitly into Integer and enum fields, and a number outside
        ''' Integer range raises an overflow at that assignment.
        ''' </summary>
        Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
            m_lPagerTypeOffset = dbRec.LongValue("PagerTypeOffset")
            m_szDescription = dbRec.StringValue("Description")
            m_eDeviceType = dbRec.LongValue("DeviceType")
            m_eCommsType = dbRec.LongValue("CommsType")
            m_iAttachedToDevice = dbRec.LongValue("AttachedToDevice")
            m_iBaudRate = dbRec.LongValue("BaudRate")
            m_eParity = dbRec.LongValue("Parity")
            m_eStopBits = dbRec.LongValue("StopBits")
            m_eHandshake = dbRec.LongValue("Handshake")
            m_iDataBits = dbRec.LongValue("DataBits")
            m_szIPAddress = dbRec.StringValue("IPAddress")
            m_iUSBPort = dbRec.LongValue("USBPort")
            m_bDTREnable = dbRec.BoolValue("DTREnable")
            m_bRTSEnable = dbRec.BoolValue("RTSEnable")
            m_iComPort = dbRec.IntValue("ComPort")
            m_iSystemID = dbRec.IntValue("SystemID")
            m_ePagerMode = dbRec.IntValue("PagerMode")
            Me.Token = dbRec.StringValue("Token")
        End Sub

    End Class

    ''' <summary>
    ''' One cache shared by all instances, keyed by PagerTypeOffset boxed as a Long. Lookups must
    ''' also pass a Long, because in a Hashtable a boxed Integer with the same number does not match
    ''' a Long key.
    ''' </summary>
    Private Shared m_Cache As System.Collections.Hashtable = Nothing

    ''' <summary>
    ''' Removes the entry named by a string key in the form CacheKey produces; Option Strict Off
    ''' converts the text to Long so it matches the stored key type. Nothing, an empty string and a
    ''' cache not yet built are all ignored.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)

        Dim lOffset As Long

        If szKey IsNot Nothing Then
            If szKey.Length > 0 Then
                If m_Cache IsNot Nothing Then
                    lOffset = szKey
                    If (m_Cache.Contains(lOffset)) Then
                        m_Cache.Remove(lOffset)
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Exposes the current row's offset as text, the form RemoveCacheRec accepts.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            CacheKey = Me.LongValue("PagerTypeOffset")
        End Get
    End Property

    ''' <summary>
    ''' Drops the cache entry for the row the recordset is currently on, and does nothing before the
    ''' cache exists.
    ''' </summary>
    Public Overrides Sub DeleteCacheRec()
        Dim lOffset As Long

        lOffset = Me.LongValue("PagerTypeOffset")
        If m_Cache IsNot Nothing Then
            If m_Cache.ContainsKey(lOffset) Then
                m_Cache.Remove(lOffset)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Adds or refreshes the cache entry for the current row. An existing cPagerTypesRec is updated
    ''' in place rather than replaced, so objects already returned by FindCache see the new values.
    ''' </summary>
    Public Overrides Sub UpdateCache()

        Dim oTeams As cPagerTypesRec
        Dim lOffset As Long

        lOffset = Me.LongValue("PagerTypeOffset")

        If m_Cache Is Nothing Then
            m_Cache = New System.Collections.Hashtable
        End If

        If m_Cache IsNot Nothing Then
            If m_Cache.ContainsKey(lOffset) Then
                oTeams = m_Cache.Item(lOffset)
            Else
                oTeams = New cPagerTypesRec
                m_Cache.Add(lOffset, oTeams)
            End If

            oTeams.InitFromDatabase(Me)
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the whole cache by clearing any entries and calling UpdateCache for each row in
    ''' offset order. If Open fails, the cache is left empty but no longer Nothing, so FindCache
    ''' will not retry the load.
    ''' </summary>
    Public Overrides Sub Cache()

        If m_Cache Is Nothing Then
            m_Cache = New System.Collections.Hashtable
        Else
            m_Cache.Clear()
        End If

        ' Selects every column because InitFromDatabase reads all of them, not just offset and
        ' description.
        If Me.Open("Select * from " & TableName & " Order By PagerTypeOffset", True) Then
            While Not Me.EOF
                UpdateCache()
                Me.MoveNext()
            End While
        End If
        Close()

    End Sub

    ''' <summary>
    ''' Loads the cache on first use, then returns the cached record for the offset or Nothing if
    ''' there is none. The load runs through this same recordset, so do not call it on an instance
    ''' that is partway through its own result set.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Long) As cPagerTypesRec

        If m_Cache Is Nothing Then
            Cache()
        End If

        If m_Cache.ContainsKey(lOffset) Then
            FindCache = m_Cache.Item(lOffset)
        Else
            FindCache = Nothing
        End If

    End Function

End Class
