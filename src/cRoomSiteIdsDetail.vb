' Maps the RoomSiteIdDetail table onto the cRecordset base. Each row holds one room site id's
' rooms-system link, comms and posting settings. A shared Hashtable caches one
' cRoomSiteIdsDetailRec per SiteId: Cache reloads every row through UpdateCache, FindCache loads
' on first use, and DeleteAllForSiteID and RemoveCacheRec evict entries. Shared Init routines fill
' settings-screen combos with enum values, and GetRoomDescription supplies system names. Upgrade
' builds one detail row per room site id from the legacy single rooms interface and global option
' flags. It runs when the table is created, or when cleanup or restore finds it empty.
Imports EposDatabase.cInterfaces

Public Class cRoomSiteIdsDetail
    Inherits cRecordset
    ''' <summary>
    ''' Values 0 to 4, in the order InitPostingMethodCombo lists them; the chosen value is stored as
    ''' the combo item's ItemData.
    ''' </summary>
    Public Enum eRoomsItemSummary
        ePLU = 0
        eSalesGroup
        eMajorGroup
        eAnalysisCode
        ePrimaryGroup
    End Enum
    ''' <summary>
    ''' Values are stored in the Interface column, so existing members must keep their numbers;
    ''' GetRoomDescription and InitInterfaceCombo must both cover any member added here.
    ''' </summary>
    Public Enum enumRoomsSystem
        eNONE = 0
        eKinetics
        eRezLynx
        eManualPrinter
        eLochsAndGlens
        eRenvaDex
        eMicros4700
        eHighLevelSoftware
        ''' <summary>
        ''' Pinned to 9, so eHighLevelSoftware is 7, the value 8 has no member, and eFidelio, eOpera
        ''' and eMews continue as 10, 11 and 12.
        ''' </summary>
        eWelcomeSystems = 9
        eFidelio
        eOpera
        eMews
    End Enum
    Public Enum enumCommsMode
        eNONE = 0
        eWebservice
        eSerial
        eTCPIP
    End Enum
    ''' <summary>
    ''' The metadata collections are shared by all instances and are filled once, by the first
    ''' constructor call.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' Stays Nothing until Cache or UpdateCache first runs. Keys are boxed Long SiteIds, so a
    ''' lookup with an Integer or String key of the same number finds nothing; callers must convert
    ''' to Long first, as RemoveCacheRec does.
    ''' </summary>
    Private Shared m_Cache As Hashtable = Nothing
    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property
    ''' <summary>
    ''' A freshly created table is filled straight away from the legacy settings by Upgrade.
    ''' </summary>
    Public Overrides Sub NewTableCreated()
        Upgrade()
    End Sub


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
    ''' Caches the recordset's current row under its SiteId. An existing entry is refreshed in place
    ''' rather than replaced, so objects already handed out by FindCache see the new values. If two
    ''' rows share a SiteId, the row read later overwrites the same entry.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim objItem As cRoomSiteIdsDetailRec
        Dim lSiteId As Long
        lSiteId = Me.LongValue("SiteId")

        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        End If

        If m_Cache.ContainsKey(lSiteId) Then
            objItem = m_Cache(lSiteId)
        Else
            objItem = New cRoomSiteIdsDetailRec
            m_Cache.Add(lSiteId, objItem)
        End If
        objItem.InitFromDatabase(Me)
    End Sub
    ''' <summary>
    ''' Clears the existing Hashtable rather than creating a new one, then walks every row in SiteId
    ''' order. Close runs even when Open fails. In that case the cache stays empty but is no longer
    ''' Nothing, so FindCache will not attempt another load.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If
        If MyBase.Open("Select * from " & Me.TableName & " Order by SiteId", True) Then
            Do Until EOF
                UpdateCache()
                MyBase.MoveNext()
            Loop
        End If
        MyBase.Close()
    End Sub
    ''' <summary>
    ''' Only flag group 1 has labels. Any other number returns without clearing the control's
    ''' existing descriptions. Labels 1 to 5 follow the same order as the five legacy options
    ''' Upgrade passes first to ConvertFlagToDecimal.
    ''' </summary>
    Public Shared Sub InitFlagDescriptions(ByVal objFlagsControl As CustomControl.FlagsControl, _
     ByVal iFlagNo As Integer)
        Select Case iFlagNo
            Case 1
                objFlagsControl.ClearFlagDescriptions()
                objFlagsControl.FlagText(1) = "Dont Post Zero Value Items"
                objFlagsControl.FlagText(2) = "Alpha Room Numbers"
                objFlagsControl.FlagText(3) = "Show GuestList For Room Selection"
                objFlagsControl.FlagText(4) = "Post Room Data Grouped"
                objFlagsControl.FlagText(5) = "Confirm Room With Signature"
                objFlagsControl.FlagText(6) = "Post Item Values After Discount"
            Case Else
                Return
        End Select
    End Sub

    ''' <summary>
    ''' Like the other Init combo routines here, it appends items without clearing the combo first,
    ''' so calling it twice duplicates the list.
    ''' </summary>
    Shared Sub InitPostingMethodCombo(ByRef comCombo As CustomControl.ComboBoxEx2)
        Dim objItem As CustomControl.ComboBoxExItem
        objItem = New CustomControl.ComboBoxExItem
        objItem.Text = "PLU"
        objItem.ItemData = eRoomsItemSummary.ePLU
        comCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem.Text = "Sales Group"
        objItem.ItemData = eRoomsItemSummary.eSalesGroup
        comCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem.Text = "Major Group"
        objItem.ItemData = eRoomsItemSummary.eMajorGroup
        comCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem.Text = "Analysis Code"
        objItem.ItemData = eRoomsItemSummary.eAnalysisCode
        comCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem.Text = "Primary Group"
        objItem.ItemData = eRoomsItemSummary.ePrimaryGroup
        comCombo.Items.Add(objItem)
    End Sub

    ''' <summary>
    ''' Always puts "None" with ItemData 0 first, then one item per cached ECR with its EcrNo as
    ''' ItemData.
    ''' </summary>
    Shared Sub InitEcrCombo(ByRef comCombo As CustomControl.ComboBoxEx2)
        Dim objIRCFile As New cIRCFile
        Dim objItem As CustomControl.ComboBoxExItem
        Dim objList As SortedList = objIRCFile.GetAllIRCCacheSorted


        objItem = New CustomControl.ComboBoxExItem
        objItem.Text = "None"
        objItem.ItemData = 0
        comCombo.Items.Add(objItem)

        ' When the sorted ECR list is Nothing, the combo holds only the "None" entry.
        If Not objList Is Nothing Then
            Dim objEcrRec As cECRRec
            ' Items appear in the SortedList's key order, not in the order the ECRs were added.
            For Each KeyItem As DictionaryEntry In objList
                objEcrRec = CType(KeyItem.Value, cECRRec)

                objItem = New CustomControl.ComboBoxExItem
                objItem.Text = objEcrRec.Description
                objItem.ItemData = objEcrRec.EcrNo
                comCombo.Items.Add(objItem)
            Next
        End If

    End Sub

    ''' <summary>
    ''' "1" and "2" store the literal numbers 1 and 2, while "1.5" stores the eStopBits.OnePointFive
    ''' member.
    ''' </summary>
    Shared Sub InitStopBitsCombo(ByRef comCombo As CustomControl.ComboBoxEx2)
        comCombo.Items.Add((New CustomControl.ComboBoxExItem("1", 1)))
        comCombo.Items.Add((New CustomControl.ComboBoxExItem("1.5", cExternalDevicesRec.eStopBits.OnePointFive)))
        comCombo.Items.Add((New CustomControl.ComboBoxExItem("2", 2)))
    End Sub
    Shared Sub InitHandshakeCombo(ByRef comCombo As CustomControl.ComboBoxEx2)
        comCombo.Items.Add((New CustomControl.ComboBoxExItem("None", cExternalDevicesRec.eHandshake.None)))
        comCombo.Items.Add((New CustomControl.ComboBoxExItem("XOnXOff", cExternalDevicesRec.eHandshake.XONXOFF)))
        comCombo.Items.Add((New CustomControl.ComboBoxExItem("RequestToSend", cExternalDevicesRec.eHandshake.RequestToSend)))
        comCombo.Items.Add((New CustomControl.ComboBoxExItem("RequestToSendXOnXOff", cExternalDevicesRec.eHandshake.RequestToSendXONXOFF)))
    End Sub

    ''' <summary>
    ''' The text and the stored value are the same number, from 5 to 8.
    ''' </summary>
    Shared Sub InitDataBitsCombo(ByRef comCombo As CustomControl.ComboBoxEx2)
        comCombo.Items.Add((New CustomControl.ComboBoxExItem("5", 5)))
        comCombo.Items.Add((New CustomControl.ComboBoxExItem("6", 6)))
        comCombo.Items.Add((New CustomControl.ComboBoxExItem("7", 7)))
        comCombo.Items.Add((New CustomControl.ComboBoxExItem("8", 8)))
    End Sub
    Shared Sub InitParityCombo(ByRef comCombo As CustomControl.ComboBoxEx2)
        Dim objItem As CustomControl.ComboBoxExItem
        objItem = New CustomControl.ComboBoxExItem
        objItem.Text = "None"
        objItem.ItemData = cExternalDevicesRec.eParity.None
        comCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem.Text = "Odd"
        objItem.ItemData = cExternalDevicesRec.eParity.Odd
        comCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem.Text = "Even"
        objItem.ItemData = cExternalDevicesRec.eParity.Even
        comCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem.Text = "Mark"
        objItem.ItemData = cExternalDevicesRec.eParity.Mark
        comCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem.Text = "Space"
        objItem.ItemData = cExternalDevicesRec.eParity.Space
        comCombo.Items.Add(objItem)
    End Sub

    ''' <summary>
    ''' Offers the two header layouts defined by cRoomSiteIdsDetailRec.eGuestlineHeaderFormat, with
    ''' the enum value as each item's ItemData.
    ''' </summary>
    Shared Sub InitGuestLineHeaderFormat(ByRef comCombo As CustomControl.ComboBoxEx2)
        Dim objItem As CustomControl.ComboBoxExItem
        objItem = New CustomControl.ComboBoxExItem
        objItem.Text = "Posting Code | PoS Number"
        objItem.ItemData = cRoomSiteIdsDetailRec.eGuestlineHeaderFormat.ePostingCodePosNumber
        comCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem.Text = "Posting Code | PoS Desc | BillNo"
        objItem.ItemData = cRoomSiteIdsDetailRec.eGuestlineHeaderFormat.ePostingCodePosDescBillNo
        comCombo.Items.Add(objItem)
    End Sub

    Shared Sub InitCommsModeCombo(ByRef comCombo As CustomControl.ComboBoxEx2)
        Dim objItem As CustomControl.ComboBoxExItem
        objItem = New CustomControl.ComboBoxExItem
        objItem.Text = "NONE"
        objItem.ItemData = cRoomSiteIdsDetail.enumCommsMode.eNONE
        comCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem.Text = "WebService"
        objItem.ItemData = cRoomSiteIdsDetail.enumCommsMode.eWebservice
        comCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem.Text = "Serial"
        objItem.ItemData = cRoomSiteIdsDetail.enumCommsMode.eSerial
        comCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem.Text = "TCP/IP"
        objItem.ItemData = cRoomSiteIdsDetail.enumCommsMode.eTCPIP
        comCombo.Items.Add(objItem)
    End Sub
    ''' <summary>
    ''' Maps each enumRoomsSystem member to its display name. Any other value, such as the
    ''' unassigned 8, gives an empty string. Upgrade also uses this to name the ReasonCodes row it
    ''' creates.
    ''' </summary>
    Shared Function GetRoomDescription(ByVal eRoomType As cRoomSiteIdsDetail.enumRoomsSystem) As String
        Select Case eRoomType
            Case cRoomSiteIdsDetail.enumRoomsSystem.eNONE
                Return "None"
            Case cRoomSiteIdsDetail.enumRoomsSystem.eKinetics
                Return "Kinetics"
            Case cRoomSiteIdsDetail.enumRoomsSystem.eRezLynx
                Return "RezLynx"
            Case cRoomSiteIdsDetail.enumRoomsSystem.eManualPrinter
                Return "Manual Printer"
            Case cRoomSiteIdsDetail.enumRoomsSystem.eLochsAndGlens
                Return "Lochs And Glens"
            Case cRoomSiteIdsDetail.enumRoomsSystem.eRenvaDex
                Return "RenvaDex"
            Case cRoomSiteIdsDetail.enumRoomsSystem.eMicros4700
                Return "Micros 4700"
            Case cRoomSiteIdsDetail.enumRoomsSystem.eHighLevelSoftware
                Return "High Level Software"
            Case cRoomSiteIdsDetail.enumRoomsSystem.eWelcomeSystems
                Return "Welcome Systems"
            Case cRoomSiteIdsDetail.enumRoomsSystem.eFidelio
                Return "Fidelio"
            Case cRoomSiteIdsDetail.enumRoomsSystem.eOpera
                Return "Opera"
            Case cRoomSiteIdsDetail.enumRoomsSystem.eMews
                Return "Mews"
            Case Else
                Return ""
        End Select
    End Function
    ''' <summary>
    ''' Lists all twelve rooms systems in declared order. Labels come from GetRoomDescription, so
    ''' the combo text and the migrated ReasonCodes descriptions stay identical. Welcome Systems
    ''' carries ItemData 9.
    ''' </summary>
    Shared Sub InitInterfaceCombo(ByRef comInterface As CustomControl.ComboBoxEx2)
        Dim objItem As CustomControl.ComboBoxExItem
        objItem = New CustomControl.ComboBoxExItem
        objItem.Text = GetRoomDescription(cRoomSiteIdsDetail.enumRoomsSystem.eNONE)
        objItem.ItemData = cRoomSiteIdsDetail.enumRoomsSystem.eNONE
        comInterface.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem.Text = GetRoomDescription(cRoomSiteIdsDetail.enumRoomsSystem.eKinetics)
        objItem.ItemData = cRoomSiteIdsDetail.enumRoomsSystem.eKinetics
        comInterface.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem.Text = GetRoomDescription(cRoomSiteIdsDetail.enumRoomsSystem.eRezLynx)
        objItem.ItemData = cRoomSiteIdsDetail.enumRoomsSystem.eRezLynx
        comInterface.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem.Text = GetRoomDescription(cRoomSiteIdsDetail.enumRoomsSystem.eManualPrinter)
        objItem.ItemData = cRoomSiteIdsDetail.enumRoomsSystem.eManualPrinter
        comInterface.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem.Text = GetRoomDescription(cRoomSiteIdsDetail.enumRoomsSystem.eLochsAndGlens)
        objItem.ItemData = cRoomSiteIdsDetail.enumRoomsSystem.eLochsAndGlens
        comInterface.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem.Text = GetRoomDescription(cRoomSiteIdsDetail.enumRoomsSystem.eRenvaDex)
        objItem.ItemData = cRoomSiteIdsDetail.enumRoomsSystem.eRenvaDex
        comInterface.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem.Text = GetRoomDescription(cRoomSiteIdsDetail.enumRoomsSystem.eMicros4700)
        objItem.ItemData = cRoomSiteIdsDetail.enumRoomsSystem.eMicros4700
        comInterface.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem.Text = GetRoomDescription(cRoomSiteIdsDetail.enumRoomsSystem.eHighLevelSoftware)
        objItem.ItemData = cRoomSiteIdsDetail.enumRoomsSystem.eHighLevelSoftware
        comInterface.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem.Text = GetRoomDescription(cRoomSiteIdsDetail.enumRoomsSystem.eWelcomeSystems)
        objItem.ItemData = cRoomSiteIdsDetail.enumRoomsSystem.eWelcomeSystems
        comInterface.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem.Text = GetRoomDescription(cRoomSiteIdsDetail.enumRoomsSystem.eFidelio)
        objItem.ItemData = cRoomSiteIdsDetail.enumRoomsSystem.eFidelio
        comInterface.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem.Text = GetRoomDescription(cRoomSiteIdsDetail.enumRoomsSystem.eOpera)
        objItem.ItemData = cRoomSiteIdsDetail.enumRoomsSystem.eOpera
        comInterface.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem.Text = GetRoomDescription(cRoomSiteIdsDetail.enumRoomsSystem.eMews)
        objItem.ItemData = cRoomSiteIdsDetail.enumRoomsSystem.eMews
        comInterface.Items.Add(objItem)
    End Sub
    ''' <summary>
    ''' Loads the whole table on first use, then looks up by Long key. It returns Nothing when no
    ''' row exists for the site.
    ''' </summary>
    Public Function FindCache(ByVal lSiteId As Long) As cRoomSiteIdsDetailRec
        If m_Cache Is Nothing Then Cache()
        If Not m_Cache Is Nothing AndAlso m_Cache.ContainsKey(lSiteId) Then
            Return CType(m_Cache(lSiteId), cRoomSiteIdsDetailRec)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The cache entry is evicted only when the base delete reports success. The Long SiteId is
    ''' passed to the String parameter of RemoveCacheRec and parsed back there, so 12 becomes "12"
    ''' and then 12 again.
    ''' </summary>
    Public Function DeleteAllForSiteID(ByVal lSiteID As Long) As Boolean
        Dim bDeleted As Boolean = MyBase.DeleteALL("SiteId=" & lSiteID)
        If bDeleted Then
            RemoveCacheRec(lSiteID)
        End If
        Return bDeleted
    End Function

    ''' <summary>
    ''' Does nothing for a Nothing or empty key, or before any cache exists. The key text is
    ''' converted to Long so that it matches the boxed Long keys UpdateCache stores.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If Not szKey Is Nothing AndAlso szKey.Length > 0 AndAlso Not m_Cache Is Nothing Then
            Dim lSiteId As Long
            lSiteId = cUtilities.StringToLong(szKey)
            If m_Cache.ContainsKey(lSiteId) Then
                m_Cache.Remove(lSiteId)
            End If
        End If
    End Sub

    ''' <summary>
    ''' SiteId as text, the same form RemoveCacheRec parses back into a cache key.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return Me.LongValue("SiteId").ToString
        End Get
    End Property

    ''' <summary>
    ''' Runs only when the table has no rows. It then migrates legacy settings here and in
    ''' cRoomSiteChargeCodes.
    ''' </summary>
    Public Overrides Sub CleanUpRecords(ByVal szAppPath As String)
        If Me.Count("*", "") = 0 Then
            Upgrade()
            Dim objims As New cRoomSiteChargeCodes
            objims.Upgrade()

        End If
    End Sub

    ''' <summary>
    ''' A restore that leaves the table empty triggers the same migration as table creation.
    ''' </summary>
    Public Overrides Sub OnAfterRestore(ByVal szAppPath As String)
        If Me.Count("*", "") = 0 Then
            Upgrade()
        End If
    End Sub


    ''' <summary>
    ''' Collects the room site ids from ReasonCodes rows of type eRoomSiteIDS, keeping only ReasonNo
    ''' greater than 0. If that query cannot be opened, it returns without migrating anything.
    ''' </summary>
    Public Shared Sub Upgrade()
        Dim objReasons As New cReasonCodes
        Dim colSiteIds As New ArrayList
        Dim objRoomDetRec As New cRoomSiteIdsDetail
        Dim bFail As Boolean = False
        If Not objReasons.Open("Select * From ReasonCodes Where ReasonType=" & cReasonCodes.eReasonCodes.eRoomSiteIDS, False) Then
            bFail = True
        Else
            Do Until objReasons.EOF
                If objReasons.LongValue("ReasonNo") > 0 Then
                    colSiteIds.Add(objReasons.LongValue("ReasonNo"))
                End If
                objReasons.MoveNext()
            Loop
        End If
        objReasons.Close()

        If bFail Then Return
        ' Reads the legacy single rooms-interface settings. Every migrated site receives the same
        ' copy of them.
        Dim objRoomsIFace As cInterfaces.cOLDRoomsInterface = New cInterfaces().GetInterFace(cInterfaces.eInterfaceType.eoldRooms)
        ' If no room site ids exist but a rooms system was configured, it creates ReasonNo 1
        ' described by that system's name. Site 1 is migrated only if the new row's Update
        ' succeeds.
        If colSiteIds.Count = 0 AndAlso objRoomsIFace.RoomsSystem <> cRoomSiteIdsDetail.enumRoomsSystem.eNONE Then
            If objReasons.Open("Select * From ReasonCodes Where ReasonType=" & cReasonCodes.eReasonCodes.eRoomSiteIDS _
             & " AND ReasonNo=1", False) Then
                If objReasons.EOF Then
                    objReasons.AddNew()
                    objReasons.Fields("ReasonType", Nothing) = cReasonCodes.eReasonCodes.eRoomSiteIDS
                    objReasons.Fields("ReasonNo", Nothing) = 1
                    objReasons.Fields("ItemData", Nothing) = 1
                    objReasons.Fields("ItemData2", Nothing) = 1
                    objReasons.Fields("Disabled", Nothing) = False
                    objReasons.Fields("Description", Nothing) = GetRoomDescription(objRoomsIFace.RoomsSystem)
                    If objReasons.Update Then colSiteIds.Add(1)
                End If
            End If
            objReasons.Close()
        End If
        If colSiteIds.Count > 0 Then
            ' Timed events of the legacy shift-allowance type become per-site shift rows further
            ' down.
            Dim objEvents As cTimedEventRec() = New cTimedEvent().GetEvents(cTimedEventRec.eEventTypes.NOTUSED_RoomsShiftAllowanceNo, 0)
            Dim objRoomShifts As New cRoomShiftNumbers


            'migrate from options

            Dim bCancelZeroVals As Boolean = cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.NotUsed_DontPostZeroValueItemsToRooms)
            Dim bAlphaRoomNumbers As Boolean = cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.NotUsed_AlphaRoomNumbers)
            Dim bShowGuestListForRoomSelection As Boolean = cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.NotUsed_ShowGuestListForRoomSelection)
            Dim bPostRoomDataGrouped As Boolean = cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.NotUsed_PostRezDataGrouped)
            Dim bConfirmRoomWithSignature As Boolean = cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.NotUsed_ConfirmRoomWithSignature)
            ' Ends up as the first site id in ReasonCodes read order. For ids 3 then 5 it is 3,
            ' and that id is the one later recorded as the non-room-sales site.
            Dim lNonRoomSiteId As Long = 0
            For Each lSiteId As Long In colSiteIds
                If lNonRoomSiteId = 0 Then lNonRoomSiteId = lSiteId
                ' A detail row is added only when none exists for this SiteId. Re-running Upgrade
                ' therefore never duplicates or overwrites a site's settings. The SQL names the
                ' table literally, so it must match the TableName set in the constructor.
                If objRoomDetRec.Open("Select * From RoomSiteIdDetail Where SiteId=" & lSiteId, False) Then
                    If objRoomDetRec.EOF Then
                        objRoomDetRec.AddNew()
                        objRoomDetRec.Fields("SiteId", Nothing) = lSiteId
                        objRoomDetRec.Fields("Interface", Nothing) = objRoomsIFace.RoomsSystem
                        objRoomDetRec.Fields("CommsMode", Nothing) = objRoomsIFace.CommsMode
                        objRoomDetRec.Fields("URL", Nothing) = objRoomsIFace.URL

                        objRoomDetRec.Fields("Timeout", Nothing) = objRoomsIFace.TimeOut
                        objRoomDetRec.Fields("UserName", Nothing) = objRoomsIFace.UserName
                        objRoomDetRec.Fields("Password", Nothing) = objRoomsIFace.Password
                        objRoomDetRec.Fields("TipsPostingCode", Nothing) = objRoomsIFace.TipsPostingCode
                        objRoomDetRec.Fields("RoomsPrinter", Nothing) = objRoomsIFace.RoomsPrinter
                        objRoomDetRec.Fields("DefaultServingTime", Nothing) = objRoomsIFace.DefaultShiftNo
                        objRoomDetRec.Fields("PostingMethod", Nothing) = objRoomsIFace.PostingItemMethod
                        objRoomDetRec.Fields("RoomNumberMask", Nothing) = objRoomsIFace.RoomNoMask
                        objRoomDetRec.Fields("ComPort", Nothing) = objRoomsIFace.ComPort

                        objRoomDetRec.Fields("BaudRate", Nothing) = objRoomsIFace.BaudRate
                        objRoomDetRec.Fields("DataBits", Nothing) = objRoomsIFace.DataBits
                        objRoomDetRec.Fields("Parity", Nothing) = objRoomsIFace.Parity
                        objRoomDetRec.Fields("StopBits", Nothing) = objRoomsIFace.StopBits
                        objRoomDetRec.Fields("Handshake", Nothing) = objRoomsIFace.HandShake

                        objRoomDetRec.Fields("ConnectedToECR", Nothing) = objRoomsIFace.ConnectedToECR
                        objRoomDetRec.Fields("IPPort", Nothing) = objRoomsIFace.IPPort
                        ' DTR and RTS come from the legacy interface's flag indexer, not from
                        ' named properties.
                        objRoomDetRec.Fields("DTREnable", Nothing) = objRoomsIFace(cInterfaces.cOLDRoomsInterface.eFlags.eDTR)
                        objRoomDetRec.Fields("RTSEnable", Nothing) = objRoomsIFace(cInterfaces.cOLDRoomsInterface.eFlags.eRTS)
                        objRoomDetRec.Fields("DefaultRevenueCentre", Nothing) = objRoomsIFace.ProfitCentre
                        objRoomDetRec.Fields("DefaultGuestNo", Nothing) = objRoomsIFace.DefaultGuestNo
                        objRoomDetRec.Fields("ServiceChargePostingCode", Nothing) = objRoomsIFace.ServiceChargePostingCode
                        ' Sixteen booleans are passed: the five legacy options in label order,
                        ' then eleven False. Flag 6, "Post Item Values After Discount", therefore
                        ' starts cleared.
                        objRoomDetRec.Fields("Flags1", Nothing) = ConvertFlagToDecimal(bCancelZeroVals, _
                           bAlphaRoomNumbers, bShowGuestListForRoomSelection, bPostRoomDataGrouped, _
                            bConfirmRoomWithSignature, False, False, False, False, False, False, False, False, False, False, False)
                        objRoomDetRec.Update()
                    End If
                End If
                ' Closed on every pass because the same recordset object is reopened for the next
                ' site.
                objRoomDetRec.Close()
                If Not objEvents Is Nothing Then
                    ' Shifts are copied only for a site that has no shift rows yet. Events whose
                    ' m_Offset1 is 0 or less are skipped, and m_Offset1 is passed as UpdateShift's
                    ' second argument.
                    If objRoomShifts.Count("*", "Siteid=" & lSiteId) < 1 Then
                        For Each objEventRec As cTimedEventRec In objEvents
                            If objEventRec.m_Offset1 > 0 Then
                                objRoomShifts.UpdateShift(lSiteId, objEventRec.m_Offset1, objEventRec.m_Description, _
                                  objEventRec.m_StartTime, objEventRec.m_EndTime)
                            End If
                        Next
                    End If

                End If
            Next
            ' The legacy "send non-room sales" option is carried over by recording the first site
            ' id in the options detail.
            If lNonRoomSiteId > 0 AndAlso cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.NotUsed_SendNonRoomsSalesToRoomSystem) Then
                Dim objOptDet As New cOptionsDet
                objOptDet.UpdateDetRec(cOptionsDet.eRecordType.eNonRoomSalesSiteId, lNonRoomSiteId)
            End If
        End If

    End Sub

    ''' <summary>
    ''' The shared program info, field list and index are built only on the first instance; later
    ''' instances reuse them. TableName is set on every instance.
    ''' </summary>
    Public Sub New()
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eRoomSiteIDS, "Room SiteID Det", "", 0, True, True, True, True, True, True, True, False, "", True, "")

        End If
        ' Cache builds its SQL from this name, but Upgrade's SQL names the table literally, so
        ' both must change together.
        TableName = "RoomSiteIdDetail"
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            ' Column names here must match the names used in UpdateCache, CacheKey and Upgrade.
            ' Upgrade writes fields by name, so the order of RTSEnable and DTREnable in this list
            ' does not matter to it.
            Me.AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, "")
            Me.AddField("SiteId", cFieldInfo.enumdbFieldType.Int, 0, 6, True, "")
            Me.AddField("Interface", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            Me.AddField("CommsMode", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            Me.AddField("URL", cFieldInfo.enumdbFieldType.VarCharField, 0, 300, False, "")
            Me.AddField("Timeout", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            Me.AddField("UserName", cFieldInfo.enumdbFieldType.VarCharField, 0, 300, False, "")
            Me.AddField("Password", cFieldInfo.enumdbFieldType.VarCharField, 0, 300, False, "")
            Me.AddField("TipsPostingCode", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            Me.AddField("RoomsPrinter", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            Me.AddField("DefaultServingTime", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            Me.AddField("PostingMethod", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            Me.AddField("RoomNumberMask", cFieldInfo.enumdbFieldType.VarCharField, 0, 100, False, "")
            Me.AddField("ComPort", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            Me.AddField("BaudRate", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            Me.AddField("DataBits", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            Me.AddField("Parity", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            Me.AddField("StopBits", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            Me.AddField("Handshake", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            Me.AddField("ConnectedToECR", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            Me.AddField("IPPort", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            Me.AddField("RTSEnable", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "")
            Me.AddField("DTREnable", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "")
            Me.AddField("DefaultRevenueCentre", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            Me.AddField("DefaultGuestNo", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            Me.AddField("ServiceChargePostingCode", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            Me.AddField("Flags1", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            Me.AddField("GuestlineHeaderFormat", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
        End If
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            ' Index 1 is on SiteId alone, the column every query and cache lookup in this class
            ' uses.
            AddIndex(1, New String() {"SiteId"}, False)
        End If
    End Sub

End Class
