' Lists the machine's network adapters through System.Net.NetworkInformation and turns them into
' plain records: cIPInfoRec holds one IPv4 address and cInterfaceInfoRec holds one adapter. The
' raw adapter array from GetAllNetworkInterfaces is cached in a Shared field that every instance
' reads. That cache is refreshed on request, and it is also dropped whenever a scan collects
' nothing. GetThisIPInfo is the main path: it builds an IPInfo, calls GetInfo (which locks and
' runs GetFFInfo to fill the address list), then picks one address by previously used IP, then by
' local range text, and otherwise hands back every candidate in a cIPINFO_STRUCT. GetInterfaceInfo
' and initNetworkCardCombo list adapters for a combo box, and the text saved from that combo comes
' back later as the adapter-name filter used by GetFFInfo.
Imports System.Net
Imports System.Net.Sockets
Imports System.Net.NetworkInformation

Namespace AdapterInfo

    ''' <summary>
    ''' Each instance owns its own result lists (m_CollAddresses, m_CollInterfaces), while the
    ''' adapter snapshot, host name and lock are Shared, so all IPInfo objects read and refresh the
    ''' same cached adapter array.
    ''' </summary>
    Public Class IPInfo

#Region "Declarations"
        ''' <summary>
        ''' One network adapter as collected by GetInterfaceInfo; string getters return String.Empty
        ''' in place of Nothing, so callers can use Length without a null check.
        ''' </summary>
        Public Class cInterfaceInfoRec
            ''' <summary>
            ''' Values 1 to 7 are numbered to line up with the framework OperationalStatus values,
            ''' so a direct CType from the framework value carries its meaning; eNONE (0) has no
            ''' framework counterpart and marks a status that was never read or could not be read.
            ''' </summary>
            Public Enum eOperationalStatus
                eNONE = 0
                eUP = 1       ' System.Net.NetworkInformation.OperationalStatus.Up
                eDown = 2     ' System.Net.NetworkInformation.OperationalStatus.Down
                eTesting = 3  ' System.Net.NetworkInformation.OperationalStatus.Testing
                eUnknown = 4  ' System.Net.NetworkInformation.OperationalStatus.Unknown
                eDormant = 5  ' System.Net.NetworkInformation.OperationalStatus.Dormant
                eNotPresent = 6  ' System.Net.NetworkInformation.OperationalStatus.NotPresent
                eLowerLayerDown = 7  ' System.Net.NetworkInformation.OperationalStatus.LowerLayerDown
            End Enum

            ''' <summary>
            ''' Numbered to line up with the framework NetworkInterfaceType values so
            ''' GetInterfaceInfo can convert with a plain CType; eNone (0) is only the default
            ''' before the type is read, and eUnknown is the fallback used when the conversion
            ''' throws.
            ''' </summary>
            Public Enum eNetworkInterfaceType
                eAsymmetricDsl = 94 ' NetworkInterfaceType.AsymmetricDsl,  'Asymmetric Digital Subscriber Line (ADSL).
                eAtm = 37 ' NetworkInterfaceType.Atm,   'Asynchronous Transfer Mode (ATM).
                eBasicIsdn = 20 ' NetworkInterfaceType.BasicIsdn,   'Integrated service digital network (ISDN).
                eEthernet = 6 ' NetworkInterfaceType.Ethernet,   'Ethernet.
                eEthernet3Megabit = 26 ' NetworkInterfaceType.Ethernet3Megabit,   'Ethernet 3 Megabit.
                eFastEthernetFx = 69 ' NetworkInterfaceType.FastEthernetFx,   'Fast Ethernet.
                eFastEthernetT = 62 ' NetworkInterfaceType.FastEthernetT,   'Fast Ethernet (twisted pair).
                eFddi = 15 ' NetworkInterfaceType.Fddi,   'Fiber Distributed Data Interface.
                eGenericModem = 48 ' NetworkInterfaceType.GenericModem,   'Modem.
                eGigabitEthernet = 117 ' NetworkInterfaceType.GigabitEthernet,   'Gigabit Ethernet.
                eHighPerformanceSerialBus = 144 ' NetworkInterfaceType.HighPerformanceSerialBus,   'High performance serial bus.
                eIPOverAtm = 114 ' NetworkInterfaceType.IPOverAtm,   'Internet Protocol (IP) over Asynchronous Transfer Mode (ATM).
                eIsdn = 63 ' NetworkInterfaceType.Isdn,   'General ISDN.
                eLoopback = 24 ' NetworkInterfaceType.Loopback,   'Loopback.
                eMultiRateSymmetricDsl = 143 ' NetworkInterfaceType.MultiRateSymmetricDsl,   'Multi-rate symmetric DSL.
                ePpp = 23 ' NetworkInterfaceType.Ppp,   'Point-To-Point Protocol (PPP).
                ePrimaryIsdn = 21 ' NetworkInterfaceType.PrimaryIsdn,   'ISDN T1, E1.
                eRateAdaptDsl = 95 ' NetworkInterfaceType.RateAdaptDsl,   'Rate Adaptable DSL.
                eSlip = 28 ' NetworkInterfaceType.Slip,   'Serial Line Internet Protocol (SLIP).
                eSymmetricDsl = 96 ' NetworkInterfaceType.SymmetricDsl,   'Symmetric Digital Subscriber Line (SDSL).
                eTokenRing = 9 ' NetworkInterfaceType.TokenRing,   'Token ring.
                eTunnel = 131 ' NetworkInterfaceType.Tunnel,   'Tunnel.
                eUnknown = 1 ' NetworkInterfaceType.Unknown,   'Unknown/not defined.
                eVeryHighSpeedDsl = 97 ' NetworkInterfaceType.VeryHighSpeedDsl,   'Very High Speed Digital Data Line (VDSL).
                eWireless80211 = 71 ' NetworkInterfaceType.Wireless80211,  'Wi-Fi.
                eNone = 0
            End Enum

            Private m_szMacAddress As String = String.Empty
            Private m_bWireLess As Boolean = False
            ''' <summary>
            ''' Copied unchanged from NetworkInterface.Speed, which the framework reports in bits
            ''' per second; it stays 0 if reading it throws.
            ''' </summary>
            Public Property Speed As Long
            Public Property NetworkInterfaceType As eNetworkInterfaceType
            Private m_szGateWay As String
            ''' <summary>
            ''' Set by GetInterfaceInfo to the last gateway in the adapter's collection of any
            ''' address family; the getter maps an unset (Nothing) backing field to String.Empty.
            ''' </summary>
            Public Property GateWay As String
                Get
                    Dim strTmp As String
                    If m_szGateWay Is Nothing Then
                        strTmp = String.Empty
                    Else
                        strTmp = m_szGateWay
                    End If
                    Return strTmp
                End Get
                Set(value As String)
                    m_szGateWay = value
                End Set
            End Property
            Private m_szID As String
            ''' <summary>
            ''' Holds the framework adapter Id as a string; it stays empty if reading it throws.
            ''' </summary>
            Public Property ID As String
                Get
                    Dim strTmp As String
                    If m_szID Is Nothing Then
                        strTmp = String.Empty
                    Else
                        strTmp = m_szID
                    End If
                    Return strTmp
                End Get
                Set(value As String)
                    m_szID = value
                End Set
            End Property

            Private m_szName As String
            ''' <summary>
            ''' Holds NetworkInterface.Name, whereas InterFaceName holds Description; the
            ''' adapter-name filter in GetFFInfo matches Description, not this value.
            ''' </summary>
            Public Property Name As String
                Get
                    Dim strTmp As String
                    If m_szName Is Nothing Then
                        strTmp = String.Empty
                    Else
                        strTmp = m_szName
                    End If
                    Return strTmp
                End Get
                Set(value As String)
                    m_szName = value
                End Set
            End Property

            Public Property SupportsMulticast As Boolean

            ''' <summary>
            ''' Set True by GetInterfaceInfo only when the adapter type converts to eWireless80211;
            ''' otherwise it stays False.
            ''' </summary>
            Public Property WireLess As Boolean
                Get
                    Return m_bWireLess
                End Get
                Set(value As Boolean)
                    m_bWireLess = value
                End Set
            End Property
            Private m_szInterFaceName As String = String.Empty
            ''' <summary>
            ''' Holds the adapter Description; this is the text shown in the network card combo and
            ''' later matched by prefix in GetFFInfo.
            ''' </summary>
            Public Property InterFaceName As String
                Get
                    Dim strTmp As String
                    If m_szInterFaceName Is Nothing Then
                        strTmp = String.Empty
                    Else
                        strTmp = m_szInterFaceName
                    End If
                    Return strTmp
                End Get
                Set(value As String)
                    m_szInterFaceName = value
                End Set
            End Property

            ''' <summary>
            ''' Starts as eNONE so a record whose status read failed still has a defined value.
            ''' </summary>
            Public Property OperationalStatus As cInterfaceInfoRec.eOperationalStatus = cInterfaceInfoRec.eOperationalStatus.eNONE

            ''' <summary>
            ''' Holds the colon-separated form built by MakeMacString; GetInterfaceInfo keeps a
            ''' record only when this is non-empty.
            ''' </summary>
            Public Property MacAddress As String
                Get
                    Dim strTmp As String
                    If m_szMacAddress Is Nothing Then
                        strTmp = String.Empty
                    Else
                        strTmp = m_szMacAddress
                    End If
                    Return strTmp
                End Get
                Set(value As String)
                    m_szMacAddress = value
                End Set
            End Property
        End Class

        ''' <summary>
        ''' One IPv4 address on one adapter, created by GetFFInfo; an adapter with several IPv4
        ''' addresses yields several records that share its MAC, name, status and gateway.
        ''' </summary>
        Public Class cIPInfoRec
            Private m_szIP As String = String.Empty
            Private m_szSubNet As String = String.Empty
            Private m_szGateWayAddress As String
            Private m_szBroadCast As String = String.Empty
            Private m_szMacAddress As String = String.Empty
            Private m_szInterFaceName As String = String.Empty
            ''' <summary>
            ''' Copies the adapter's operational status at scan time, not per address.
            ''' </summary>
            Public Property Status As cInterfaceInfoRec.eOperationalStatus

            Public Property InterFaceName As String
                Get
                    Dim strTmp As String
                    If m_szInterFaceName Is Nothing Then
                        strTmp = String.Empty
                    Else
                        strTmp = m_szInterFaceName
                    End If
                    Return strTmp
                End Get
                Set(value As String)
                    m_szInterFaceName = value
                End Set
            End Property

            Public ReadOnly Property RangeMask As String
                Get
                    Dim szMASK As String = String.Empty
                    Dim arrParts() As String
                    Try
                        arrParts = Split(m_szIP, ".")
                    Catch ex As Exception
                        arrParts = Nothing
                    End Try
                    If arrParts IsNot Nothing Then
                        If arrParts.Length = 4 Then
                            szMASK = arrParts(0) & "." & arrParts(1) & "." & arrParts(2)
                        End If
                    End If
                    Return szMASK
                End Get
            End Property
            ''' <summary>
            ''' IPAddress, SubNet and BroadCast return their backing fields as stored, without
            ''' mapping Nothing; GetFFInfo fills them from ToString and MakeBroadcast results.
            ''' </summary>
            Public Property IPAddress As String
                Get
                    Return m_szIP
                End Get
                Set(value As String)
                    m_szIP = value
                End Set
            End Property
            Public Property SubNet As String
                Get
                    Return m_szSubNet
                End Get
                Set(value As String)
                    m_szSubNet = value
                End Set
            End Property
            Public Property GateWayAddress As String
                Get
                    Dim strTmp As String
                    If m_szGateWayAddress Is Nothing Then
                        strTmp = String.Empty
                    Else
                        strTmp = m_szGateWayAddress
                    End If
                    Return strTmp
                End Get
                Set(value As String)
                    m_szGateWayAddress = value
                End Set

            End Property
            ''' <summary>
            ''' Empty when MakeBroadcast could not parse the address or mask.
            ''' </summary>
            Public Property BroadCast As String
                Get
                    Return m_szBroadCast
                End Get
                Set(value As String)
                    m_szBroadCast = value
                End Set
            End Property

            Public Property MacAddress As String
                Get
                    Dim strTmp As String
                    If m_szMacAddress Is Nothing Then
                        strTmp = String.Empty
                    Else
                        strTmp = m_szMacAddress
                    End If
                    Return strTmp
                End Get
                Set(value As String)
                    m_szMacAddress = value
                End Set
            End Property

        End Class

        ''' <summary>
        ''' Result of GetThisIPInfo: either one chosen address copied into the string properties,
        ''' or, when several addresses exist and none could be chosen, an empty IPAddress with all
        ''' candidates in m_arrIPAddresses.
        ''' </summary>
        Public Class cIPINFO_STRUCT
            Private m_szHostName As String
            Private m_szIPADDRESS As String
            Private m_szBroadCastAddress As String
            Private m_szGateWayAddress As String

            ''' <summary>
            ''' Set True whenever GetInfo found two or more addresses, and it stays True even after
            ''' one of them is chosen by existing IP or range.
            ''' </summary>
            Public m_bMultiAddressesDetected As Boolean
            ''' <summary>
            ''' Filled with cIPInfoRec items only in the fallback where nothing was chosen;
            ''' GetThisIPInfo creates it on every call, so its results always hold a list here.
            ''' </summary>
            Public m_arrIPAddresses As ArrayList
            ''' <summary>
            ''' Set True only when GetInfo returned False, meaning no IPv4 address was collected;
            ''' every string field then stays empty.
            ''' </summary>
            Public m_bNoIpAddressesDetected As Boolean
            Private m_szSubNetMask As String
            Private m_szMACAddress As String
            Private m_szInterFaceName As String
            ''' <summary>
            ''' Copies the Status of the chosen cIPInfoRec; it stays eNONE when no single address
            ''' was chosen.
            ''' </summary>
            Public Property Status As cInterfaceInfoRec.eOperationalStatus
            Public Property InterFaceName As String
                Get
                    Dim strTmp As String
                    If m_szInterFaceName Is Nothing Then
                        strTmp = String.Empty
                    Else
                        strTmp = m_szInterFaceName
                    End If
                    Return strTmp
                End Get
                Set(value As String)
                    m_szInterFaceName = value
                End Set
            End Property
            Public Property MACAddress As String
                Get
                    Dim strTmp As String
                    If m_szMACAddress Is Nothing Then
                        strTmp = String.Empty
                    Else
                        strTmp = m_szMACAddress
                    End If
                    Return strTmp
                End Get
                Set(value As String)
                    m_szMACAddress = value
                End Set
            End Property
            Public Property SubNetMask As String
                Get
                    Dim strTmp As String
                    If m_szSubNetMask Is Nothing Then
                        strTmp = String.Empty
                    Else
                        strTmp = m_szSubNetMask
                    End If
                    Return strTmp
                End Get
                Set(value As String)
                    m_szSubNetMask = value
                End Set
            End Property
            Public Property GateWayAddress As String
                Get
                    Dim strTmp As String
                    If m_szGateWayAddress Is Nothing Then
                        strTmp = String.Empty
                    Else
                        strTmp = m_szGateWayAddress
                    End If
                    Return strTmp
                End Get
                Set(value As String)
                    m_szGateWayAddress = value
                End Set

            End Property
            Public Property BroadCastAddress As String
                Get
                    Dim strTmp As String
                    If m_szBroadCastAddress Is Nothing Then
                        strTmp = String.Empty
                    Else
                        strTmp = m_szBroadCastAddress
                    End If
                    Return strTmp
                End Get
                Set(value As String)
                    m_szBroadCastAddress = value
                End Set
            End Property
            Public Property HostName As String
                Get
                    Dim strTmp As String
                    If m_szHostName Is Nothing Then
                        strTmp = String.Empty
                    Else
                        strTmp = m_szHostName
                    End If
                    Return strTmp
                End Get
                Set(value As String)
                    m_szHostName = value
                End Set
            End Property

            ''' <summary>
            ''' An empty value means no single address was chosen; check m_bNoIpAddressesDetected
            ''' and m_bMultiAddressesDetected to tell why.
            ''' </summary>
            Public Property IPAddress As String
                Get
                    Dim strTmp As String
                    If m_szIPADDRESS Is Nothing Then
                        strTmp = String.Empty
                    Else
                        strTmp = m_szIPADDRESS
                    End If
                    Return strTmp
                End Get
                Set(value As String)
                    m_szIPADDRESS = value
                End Set
            End Property

        End Class
#End Region

        ''' <summary>
        ''' Caches the resolved host name for all instances; an empty string means not yet resolved,
        ''' so a failed lookup is attempted again on the next call.
        ''' </summary>
        Private Shared m_szHostName As String = String.Empty
        ''' <summary>
        ''' Shared adapter snapshot reused across calls; Nothing forces a fresh
        ''' GetAllNetworkInterfaces. ResetInterfaces sets it to Nothing, and so does any scan that
        ''' finds no addresses or no listable adapters.
        ''' </summary>
        Private Shared m_objInterfaces() As System.Net.NetworkInformation.NetworkInterface = Nothing

        ''' <summary>
        ''' Gets the short name from Dns.GetHostName, then resolves it with Dns.GetHostEntry and
        ''' keeps the entry's HostName; if either step throws, the result is empty and the next call
        ''' tries again.
        ''' </summary>
        Private Shared Function GetHostName() As String
            ' Turns Nothing into an empty string first so the Length test below cannot throw.
            If m_szHostName Is Nothing Then
                m_szHostName = String.Empty
            End If
            If m_szHostName.Length = 0 Then
                Dim strHostName As String = String.Empty
                Dim objHostEntry As System.Net.IPHostEntry = Nothing

                Try
                    strHostName = System.Net.Dns.GetHostName()
                Catch ex As Exception
                    strHostName = String.Empty
                End Try

                Try
                    ' Performs a name lookup that can take time; it runs only while the cache is
                    ' empty.
                    objHostEntry = System.Net.Dns.GetHostEntry(strHostName)
                Catch ex As Exception
                    objHostEntry = Nothing
                End Try
                If objHostEntry IsNot Nothing Then
                    m_szHostName = objHostEntry.HostName
                Else
                    m_szHostName = String.Empty
                End If
            End If
            Return m_szHostName
        End Function
        ''' <summary>
        ''' Requires a non-Nothing objEcrRec, because its NetWorkInterface is read on every call;
        ''' when bIgnoreExisting is False its IPAddress becomes the preferred address. bReset is
        ''' passed through to force a new adapter snapshot. The choice order is: the only address,
        ''' the previously used address, the first address containing LocalRange, and otherwise
        ''' every candidate for the caller.
        ''' </summary>
        Public Shared Function GetThisIPInfo(ByVal szAppPath As String, ByVal objEcrRec As cECRRec, ByVal bIgnoreExisting As Boolean, bReset As Boolean, eLog As cLog.eLogType) As IPInfo.cIPINFO_STRUCT
            Dim objIpInfoStructure As New cIPINFO_STRUCT
            Dim szExistingIP As String = String.Empty
            If bIgnoreExisting = True Then
                szExistingIP = String.Empty
            Else
                szExistingIP = objEcrRec.IPAddress
            End If

            objIpInfoStructure.HostName = GetHostName()

            ' Puts every output field into a known empty state before the lookup, so each path
            ' below only needs to fill the fields it chooses.
            objIpInfoStructure.m_bMultiAddressesDetected = False
            objIpInfoStructure.IPAddress = String.Empty
            objIpInfoStructure.SubNetMask = String.Empty
            objIpInfoStructure.MACAddress = String.Empty
            objIpInfoStructure.BroadCastAddress = String.Empty
            objIpInfoStructure.GateWayAddress = String.Empty
            objIpInfoStructure.m_arrIPAddresses = New ArrayList
            objIpInfoStructure.m_bNoIpAddressesDetected = False
            objIpInfoStructure.InterFaceName = String.Empty
            objIpInfoStructure.Status = cInterfaceInfoRec.eOperationalStatus.eNONE

            cLog.Log(szAppPath, eLog, "In GetThisIPInfo HostName: " & objIpInfoStructure.HostName)

            ' A fresh instance keeps this call's address list separate from other callers,
            ' although the adapter snapshot underneath is still shared.
            Dim objIPInfo As New IPInfo
            ' GetInfo returns True only when at least one address was collected, so the Else
            ' branch of the count test below always deals with two or more addresses.
            If objIPInfo.GetInfo(szAppPath, bReset, objEcrRec.NetWorkInterface, eLog) = True Then
                cLog.Log(szAppPath, eLog, "In GetThisIPInfo GetInfo OK")
                Dim collAddresses As ArrayList = objIPInfo.GetArray
                Dim objInfoRec As cIPInfoRec
                ' With exactly one address it is taken as is, without checking the existing IP or
                ' LocalRange.
                If collAddresses.Count = 1 Then
                    objInfoRec = collAddresses(0)
                    objIpInfoStructure.IPAddress = objInfoRec.IPAddress
                    objIpInfoStructure.BroadCastAddress = objInfoRec.BroadCast
                    objIpInfoStructure.GateWayAddress = objInfoRec.GateWayAddress
                    objIpInfoStructure.SubNetMask = objInfoRec.SubNet
                    objIpInfoStructure.MACAddress = objInfoRec.MacAddress
                    objIpInfoStructure.InterFaceName = objInfoRec.InterFaceName
                    objIpInfoStructure.m_bMultiAddressesDetected = False
                    objIpInfoStructure.Status = objInfoRec.Status
                    cLog.Log(szAppPath, eLog, "In GetThisIPInfo Got 1 IP: " & objIpInfoStructure.IPAddress)
                Else

                    cLog.Log(szAppPath, eLog, "In GetThisIPInfo Got Multi IP")
                    ' Set before any choice is made, so a result can carry both a chosen IPAddress
                    ' and this flag.
                    objIpInfoStructure.m_bMultiAddressesDetected = True

                    ' LOOK FOR PREVIOUSLY USED
                    If szExistingIP.Length > 0 Then

                        If objEcrRec.LocalRange.ToUpper <> "DEFAULT" Then
                            If szExistingIP.IndexOf(objEcrRec.LocalRange) = -1 Then
                                ' NOT ON THIS RANGE TRY ANOTHER
                                szExistingIP = String.Empty
                            End If
                        End If
                    End If

                    If szExistingIP.Length > 0 Then
                        For Each objInfoRec In collAddresses
                            If objInfoRec.IPAddress = szExistingIP Then
                                objIpInfoStructure.IPAddress = objInfoRec.IPAddress
                                objIpInfoStructure.BroadCastAddress = objInfoRec.BroadCast
                                objIpInfoStructure.GateWayAddress = objInfoRec.GateWayAddress
                                objIpInfoStructure.SubNetMask = objInfoRec.SubNet
                                objIpInfoStructure.MACAddress = objInfoRec.MacAddress
                                objIpInfoStructure.InterFaceName = objInfoRec.InterFaceName
                                objIpInfoStructure.Status = objInfoRec.Status
                                cLog.Log(szAppPath, eLog, "In GetThisIPInfo Got Existing IP: " & objIpInfoStructure.IPAddress)
                                ' The jump leaves the loop at the first match; the label is also
                                ' reached by falling through when nothing matched.
                                GoTo GOTIPDONE
                            End If
                        Next
                    End If
GOTIPDONE:
                    If objIpInfoStructure.IPAddress.Length = 0 Then

                        If objEcrRec.LocalRange.ToUpper <> "DEFAULT" Then
                            For Each objInfoRec In collAddresses
                                If objInfoRec.IPAddress.IndexOf(objEcrRec.LocalRange) <> -1 Then
                                    objIpInfoStructure.IPAddress = objInfoRec.IPAddress
                                    objIpInfoStructure.BroadCastAddress = objInfoRec.BroadCast
                                    objIpInfoStructure.GateWayAddress = objInfoRec.GateWayAddress
                                    objIpInfoStructure.SubNetMask = objInfoRec.SubNet
                                    objIpInfoStructure.MACAddress = objInfoRec.MacAddress
                                    objIpInfoStructure.InterFaceName = objInfoRec.InterFaceName
                                    objIpInfoStructure.Status = objInfoRec.Status
                                    cLog.Log(szAppPath, eLog, "In GetThisIPInfo Got Mask IP: " & objIpInfoStructure.IPAddress)
                                    GoTo GOTMASKIP
                                End If
                            Next
                        End If
                    End If
GOTMASKIP:
                    ' Nothing was chosen: every candidate is copied into m_arrIPAddresses for the
                    ' caller to choose from, while IPAddress stays empty.
                    If objIpInfoStructure.IPAddress.Length = 0 Then
                        cLog.Log(szAppPath, eLog, "In GetThisIPInfo Add All: " & objIpInfoStructure.IPAddress)
                        If objIpInfoStructure.IPAddress = String.Empty Then
                            For Each objInfoRec In collAddresses
                                objIpInfoStructure.m_arrIPAddresses.Add(objInfoRec)
                            Next
                        End If
                    End If

                End If

            Else
                cLog.Log(szAppPath, eLog, "In GetThisIPInfo GetInfo Failed")
                ' The result keeps the empty fields set above, and only this flag marks the
                ' failure.
                objIpInfoStructure.m_bNoIpAddressesDetected = True
            End If
            Return objIpInfoStructure
        End Function

        ''' <summary>
        ''' Dropping the shared snapshot makes the next GetFFInfo or GetInterfaceInfo re-enumerate
        ''' adapters, which has the same effect as passing bReset True to the next GetInfo.
        ''' </summary>
        Public Shared Sub ResetInterfaces()
            m_objInterfaces = Nothing
        End Sub

        ''' <summary>
        ''' Shared lock taken by GetInfo so that clearing and refilling addresses runs one thread at
        ''' a time; GetInterfaceInfo does not take it.
        ''' </summary>
        Public Shared m_objAdaptorLock As New Object
        ''' <summary>
        ''' Per-instance list of cIPInfoRec filled by GetFFInfo and handed out by GetArray.
        ''' </summary>
        Private m_CollAddresses As New System.Collections.ArrayList

        ''' <summary>
        ''' Clears the address list and rebuilds it through GetFFInfo under the shared lock, then
        ''' reports True only if at least one IPv4 address was collected. For szNICName, "Any
        ''' Available Interface" or an empty string selects all adapters, and any other text selects
        ''' adapters whose Description starts with it, ignoring case.
        ''' </summary>
        Public Function GetInfo(ByVal szAppPath As String, ByVal bReset As Boolean, ByVal szNICName As String, eLog As cLog.eLogType) As Boolean
            If bReset = False Then
                ' szNICName must not be Nothing when bReset is False: its Length is read here
                ' outside any Try, and a Nothing value would throw to the caller.
                If szNICName.Length Then
                End If
            End If
            ' Any exception from the scan is discarded, so the count check below sees whatever
            ' records were added before it was thrown.
            SyncLock m_objAdaptorLock
                Try
                    m_CollAddresses.Clear()
                    GetFFInfo(szAppPath, bReset, szNICName, eLog)
                Catch ex As Exception
                End Try
            End SyncLock
            If m_CollAddresses.Count > 0 Then
                Return True
            End If
            Return False
        End Function
        ''' <summary>
        ''' Returns the live m_CollInterfaces list itself; it is empty until GetInterfaceInfo has
        ''' run on this instance.
        ''' </summary>
        Public ReadOnly Property GetInterfaces() As ArrayList
            Get
                Return m_CollInterfaces
            End Get
        End Property
        ''' <summary>
        ''' Fills the combo with a fixed first row followed by one row per listable adapter, and
        ''' selects a row for an adapter that is Up; a row's ItemData is what later serves as the
        ''' adapter-name filter.
        ''' </summary>
        Public Sub initNetworkCardCombo(ByVal objCombo As CustomControl.ComboBoxEx, ByVal szAppPath As String)

            Dim objItem As CustomControl.ComboBoxExItem
            Dim iSelectedIndex As Integer = -1
            Dim iIndex As Integer = 0
            objCombo.Items.Clear()
            objCombo.AddCol(1, 800)

            objItem = New CustomControl.ComboBoxExItem
            ' This text is the exact literal that GetFFInfo treats as match-all, so saving this
            ' row's ItemData as the adapter name selects every adapter.
            objItem(1) = "Any Available Interface"
            objItem.ItemData = "Any Available Interface"
            objCombo.Items.Add(objItem)
            ' iIndex tracks the combo row of the next item and starts at 1 because of the fixed
            ' first row.
            iIndex += 1

            ' Passes eNONE as the log type, and uses the cached snapshot without a reset, so a
            ' stale snapshot needs ResetInterfaces beforehand.
            If GetInterfaceInfo(szAppPath, cLog.eLogType.eNONE) = True Then
                Dim objInfo As cInterfaceInfoRec
                For Each objInfo In GetInterfaces
                    objItem = New CustomControl.ComboBoxExItem
                    objItem(1) = objInfo.InterFaceName
                    ' Cuts ItemData to 50 characters; this still selects the adapter because
                    ' GetFFInfo compares each Description only up to the saved name's length, so a
                    ' 62-character description saved as its first 50 characters still matches
                    ' itself.
                    If objInfo.InterFaceName.Length > 50 Then
                        objItem.ItemData = Mid(objInfo.InterFaceName, 1, 50)
                    Else
                        objItem.ItemData = objInfo.InterFaceName
                    End If
                    ' The index is overwritten for each adapter that is Up, so the last Up adapter
                    ' in the list gets selected; if none is Up, SelectedIndex is left untouched.
                    If objInfo.OperationalStatus = cInterfaceInfoRec.eOperationalStatus.eUP Then
                        iSelectedIndex = iIndex
                    End If
                    objCombo.Items.Add(objItem)
                    iIndex += 1
                Next
            End If
            If iSelectedIndex > -1 Then
                objCombo.SelectedIndex = iSelectedIndex
            End If
        End Sub

        ''' <summary>
        ''' Returns the live list, not a copy; the next GetInfo on this instance clears and refills
        ''' the same object.
        ''' </summary>
        Public ReadOnly Property GetArray() As System.Collections.ArrayList
            Get
                Return m_CollAddresses
            End Get
        End Property
        ''' <summary>
        ''' Puts a colon before every pair of characters after the first: "001A2B3C4D5E" becomes
        ''' "00:1A:2B:3C:4D:5E". An odd length leaves a lone last character ("ABC" becomes "AB:C").
        ''' Nothing, an empty string, or input starting with fourteen '0' characters yields an empty
        ''' string.
        ''' </summary>
        Private Function MakeMacString(ByVal szMac As String) As String
            Dim szMacStr As String = String.Empty
            If szMac IsNot Nothing Then
                If szMac.Length > 0 Then
                    If szMac.StartsWith("00000000000000") Then
                        Return String.Empty
                    End If
                    Dim iCount As Integer = 1
                    For Each chr As Char In szMac
                        ' iCount alternates 1, 2, 1, 2, and a colon is added at the start of each
                        ' pair except the first.
                        If iCount = 1 Then
                            If szMacStr.Length > 0 Then
                                szMacStr = szMacStr & ":"
                            End If
                        End If
                        szMacStr = szMacStr & chr
                        If iCount = 2 Then
                            iCount = 1
                        Else
                            iCount += 1
                        End If
                    Next
                End If
            End If
            Return szMacStr
        End Function
        ''' <summary>
        ''' Steps are: obtain the adapter snapshot, filter adapters by name, then add one cIPInfoRec
        ''' per IPv4 unicast address with a mask. It appends to m_CollAddresses without clearing it,
        ''' relying on GetInfo to clear the list first.
        ''' </summary>
        Private Sub GetFFInfo(ByVal szAppPath As String, ByVal bReset As Boolean, ByVal szNICName As String, eLogType As cLog.eLogType)
            cLog.Log(szAppPath, eLogType, "In GetFFInfo: Rest = " & bReset & " NIC: " & szNICName)
            Dim objInfo As IPInfo.cIPInfoRec
            Dim objException As Exception
            Try

                ' bReset forces a new enumeration even when a snapshot is cached; if that throws,
                ' the Nothing check below tries once more.
                If bReset = True Then
                    Try
                        m_objInterfaces = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                    Catch ex As Exception
                        objException = ex
                        m_objInterfaces = Nothing
                    End Try
                End If

                ' This also covers the first call and any call after ResetInterfaces or an empty
                ' scan.
                If m_objInterfaces Is Nothing Then
                    Try
                        m_objInterfaces = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                    Catch ex As Exception
                        objException = ex
                        m_objInterfaces = Nothing
                    End Try
                End If

                If m_objInterfaces IsNot Nothing Then
                    If m_objInterfaces.Length > 0 Then
                        Dim objIpInterface As NetworkInformation.IPInterfaceProperties
                        For Each objInterface As NetworkInterface In m_objInterfaces
                            Dim szIP As String = String.Empty
                            Dim szMASK As String = String.Empty
                            Dim szBroadCastAddress As String = String.Empty
                            Dim szMac As String = String.Empty
                            Dim szGateWayAddress As String = String.Empty
                            Dim szMacString As String = String.Empty
                            Dim bProcessInterface As Boolean = False

                            Dim eOperationalStatus As cInterfaceInfoRec.eOperationalStatus
                            Try
                                objIpInterface = objInterface.GetIPProperties
                            Catch ex As Exception
                                objIpInterface = Nothing
                                cLog.Log(szAppPath, eLogType, "In GetFFInfo: GetIPProperties EX: " & ex.Message)
                            End Try
                            Try
                                ' If reading the status throws, the adapter is treated as eDown
                                ' here, whereas GetInterfaceInfo falls back to eNONE instead.
                                eOperationalStatus = CType(objInterface.OperationalStatus, cInterfaceInfoRec.eOperationalStatus)
                            Catch ex As Exception
                                cLog.Log(szAppPath, eLogType, "In GetFFInfo: OperationalStatus EX: " & ex.Message)
                                eOperationalStatus = cInterfaceInfoRec.eOperationalStatus.eDown
                            End Try

                            ' An adapter whose GetIPProperties threw is skipped entirely and adds
                            ' no records.
                            If objIpInterface IsNot Nothing Then
                                Dim szInterfaceName As String
                                Try
                                    szInterfaceName = objInterface.Description
                                Catch ex As Exception
                                    szInterfaceName = String.Empty
                                End Try

                                ' Matching ignores case and looks only at the first
                                ' szNICName.Length characters of the Description. For example,
                                ' "Ethernet Adapter" matches "ethernet adapter #2" but not
                                ' "Ethernet", because the shorter description is compared whole
                                ' and differs.
                                If szNICName = "Any Available Interface" Then
                                    bProcessInterface = True
                                Else
                                    If szNICName.Length > 0 Then
                                        Dim szCompare As String = szInterfaceName
                                        If szCompare.Length > szNICName.Length Then
                                            szCompare = Mid(szCompare, 1, szNICName.Length)
                                        End If
                                        If szNICName.ToLower = szCompare.ToLower Then
                                            bProcessInterface = True
                                        End If
                                    Else
                                        bProcessInterface = True
                                    End If
                                End If
                                If bProcessInterface = True Then
                                    Try
                                        szMac = objInterface.GetPhysicalAddress.ToString
                                    Catch ex As Exception
                                        szMac = String.Empty
                                        cLog.Log(szAppPath, eLogType, "In GetFFInfo: f.GetPhysicalAddress.ToString() Ex: " & ex.Message)
                                    End Try
                                    ' The same formatted MAC string goes on every record built
                                    ' from this adapter.
                                    szMacString = MakeMacString(szMac)

                                    cLog.Log(szAppPath, eLogType, "In GetFFInfo: Status = " & eOperationalStatus & " Interface: " & szInterfaceName & " Mac: " & szMacString)
                                    ' Only unicast addresses that have an IPv4 mask and belong to
                                    ' the InterNetwork family produce records; others are only
                                    ' logged.
                                    If objIpInterface.UnicastAddresses IsNot Nothing Then
                                        If objIpInterface.UnicastAddresses.Count > 0 Then
                                            For Each unicastAddress As System.Net.NetworkInformation.UnicastIPAddressInformation In objIpInterface.UnicastAddresses

                                                If unicastAddress.IPv4Mask IsNot Nothing Then
                                                    If unicastAddress.Address IsNot Nothing Then
                                                        If unicastAddress.Address.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                                                            szMASK = unicastAddress.IPv4Mask.ToString
                                                            szIP = unicastAddress.Address.ToString
                                                            ' The broadcast is computed from the address and its
                                                            ' own mask; it is empty if either fails to parse.
                                                            szBroadCastAddress = Me.MakeBroadcast(szIP, szMASK)
                                                            ' LOOK FOR GATEWAY
                                                            Dim objGateWayCollection As System.Net.NetworkInformation.GatewayIPAddressInformationCollection = Nothing
                                                            Try
                                                                objGateWayCollection = objIpInterface.GatewayAddresses
                                                                If objGateWayCollection IsNot Nothing Then
                                                                    ' The last IPv4 gateway in the collection wins, and every
                                                                    ' address on this adapter gets that same gateway.
                                                                    For Each objGateWay As System.Net.NetworkInformation.GatewayIPAddressInformation In objGateWayCollection
                                                                        If objGateWay IsNot Nothing Then
                                                                            If objGateWay.Address IsNot Nothing AndAlso objGateWay.Address.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                                                                                szGateWayAddress = objGateWay.Address.ToString
                                                                            End If
                                                                        End If
                                                                    Next
                                                                End If
                                                            Catch ex As Exception

                                                            End Try

                                                            ' Each record combines this address with values
                                                            ' shared across the adapter: description, MAC,
                                                            ' status and gateway.
                                                            objInfo = New cIPInfoRec
                                                            objInfo.IPAddress = szIP
                                                            objInfo.SubNet = szMASK
                                                            objInfo.InterFaceName = szInterfaceName
                                                            objInfo.BroadCast = szBroadCastAddress
                                                            objInfo.GateWayAddress = szGateWayAddress
                                                            objInfo.MacAddress = szMacString
                                                            objInfo.Status = eOperationalStatus

                                                            cLog.Log(szAppPath, eLogType, "In GetFFInfo: Got IP = " & objInfo.IPAddress)
                                                            If objInfo.IPAddress <> "0.0.0.0" Then
                                                                m_CollAddresses.Add(objInfo)
                                                            End If

                                                        Else
                                                            cLog.Log(szAppPath, eLogType, "In GetFFInfo: AddressFamily = " & unicastAddress.Address.AddressFamily)
                                                        End If
                                                    Else
                                                        cLog.Log(szAppPath, eLogType, "In GetFFInfo: unicastAddress Null")
                                                    End If

                                                Else
                                                    cLog.Log(szAppPath, eLogType, "In GetFFInfo: IP4 Mask Null")
                                                End If

                                            Next
                                        Else
                                            cLog.Log(szAppPath, eLogType, "In GetFFInfo: No Address")
                                        End If
                                    Else
                                        cLog.Log(szAppPath, eLogType, "In GetFFInfo: No Address NULL")
                                    End If
                                End If
                            End If
                        Next
                    Else
                        cLog.Log(szAppPath, eLogType, "In GetFFInfo: No Interfaces")
                    End If
                Else
                    cLog.Log(szAppPath, eLogType, "In GetFFInfo: No Interfaces NULL")
                End If
                ' An empty result clears the shared snapshot so the next call enumerates again and
                ' can see adapters that have come up since.
                If m_CollAddresses.Count = 0 Then
                    m_objInterfaces = Nothing
                End If
            Catch ex As Exception
            End Try

        End Sub

        ''' <summary>
        ''' Per-instance list of cInterfaceInfoRec filled by GetInterfaceInfo and exposed through
        ''' GetInterfaces.
        ''' </summary>
        Private m_CollInterfaces As New System.Collections.ArrayList
        ''' <summary>
        ''' Uses the cached snapshot and enumerates only when it is Nothing, since it takes no reset
        ''' flag; it returns True only when at least one adapter with a non-empty MAC string was
        ''' kept.
        ''' </summary>
        Public Function GetInterfaceInfo(ByVal szAppPath As String, eLogType As cLog.eLogType) As Boolean
            Dim objException As Exception

            m_CollInterfaces.Clear()
            Dim colMyTable As New System.Collections.Hashtable

            Try

                If m_objInterfaces Is Nothing Then
                    Try
                        m_objInterfaces = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                    Catch ex As Exception
                        objException = ex
                        m_objInterfaces = Nothing
                    End Try
                End If

                If m_objInterfaces IsNot Nothing Then
                    If m_objInterfaces.Length > 0 Then
                        cLog.Log(szAppPath, eLogType, "In GetInterfaceInfo Got: " & m_objInterfaces.Length & " Interfaces")
                        Dim objInterfaceInfoRec As cInterfaceInfoRec
                        Dim objIpInterface As NetworkInformation.IPInterfaceProperties
                        For Each objInterface As NetworkInterface In m_objInterfaces
                            Dim szMac As String = String.Empty
                            Dim szInterfaceName As String = String.Empty
                            Dim collGateways As GatewayIPAddressInformationCollection = Nothing
                            Try
                                szInterfaceName = objInterface.Description
                            Catch ex As Exception
                                szInterfaceName = String.Empty
                            End Try
                            Try
                                objIpInterface = objInterface.GetIPProperties
                            Catch ex As Exception
                                cLog.Log(szAppPath, eLogType, "In GetInterfaceInfo Interface: " & szInterfaceName & " ipInterface EX: " & ex.Message)
                                objIpInterface = Nothing
                            End Try
                            ' An adapter whose GetIPProperties threw is not listed.
                            If objIpInterface IsNot Nothing Then

                                objInterfaceInfoRec = New cInterfaceInfoRec
                                Try
                                    objInterfaceInfoRec.InterFaceName = objInterface.Description
                                Catch ex As Exception
                                End Try
                                Try
                                    ' A conversion failure falls back to eUnknown; WireLess below
                                    ' depends on this value.
                                    objInterfaceInfoRec.NetworkInterfaceType = CType(objInterface.NetworkInterfaceType, cInterfaceInfoRec.eNetworkInterfaceType)
                                Catch ex As Exception
                                    objInterfaceInfoRec.NetworkInterfaceType = cInterfaceInfoRec.eNetworkInterfaceType.eUnknown
                                End Try

                                Try
                                    objInterfaceInfoRec.Speed = objInterface.Speed
                                Catch ex As Exception
                                End Try
                                ' Falls back to eNONE, unlike GetFFInfo, which uses eDown.
                                Try
                                    objInterfaceInfoRec.OperationalStatus = CType(objInterface.OperationalStatus, cInterfaceInfoRec.eOperationalStatus)
                                Catch ex As Exception
                                    objInterfaceInfoRec.OperationalStatus = cInterfaceInfoRec.eOperationalStatus.eNONE
                                End Try
                                If objInterfaceInfoRec.NetworkInterfaceType = cInterfaceInfoRec.eNetworkInterfaceType.eWireless80211 Then
                                    objInterfaceInfoRec.WireLess = True
                                End If

                                Try
                                    objInterfaceInfoRec.SupportsMulticast = objInterface.SupportsMulticast
                                Catch ex As Exception
                                    objInterfaceInfoRec.SupportsMulticast = False
                                End Try

                                ' Each gateway overwrites the previous one, so the last entry of
                                ' any address family wins; an exception inside the loop ends it
                                ' and keeps the last value assigned.
                                Try
                                    collGateways = objIpInterface.GatewayAddresses
                                    If collGateways IsNot Nothing Then
                                        For Each objGateway As System.Net.NetworkInformation.GatewayIPAddressInformation In collGateways
                                            objInterfaceInfoRec.GateWay = objGateway.Address.ToString
                                        Next
                                    End If
                                Catch ex As Exception

                                End Try
                                Try
                                    objInterfaceInfoRec.ID = objInterface.Id
                                Catch ex As Exception
                                End Try
                                Try
                                    objInterfaceInfoRec.Name = objInterface.Name
                                Catch ex As Exception
                                End Try

                                Try
                                    szMac = objInterface.GetPhysicalAddress.ToString
                                Catch ex As Exception
                                    szMac = String.Empty
                                End Try
                                objInterfaceInfoRec.MacAddress = MakeMacString(szMac)
                                ' Only adapters with a non-empty MAC string are listed, so an
                                ' adapter without a physical address, or one starting with
                                ' fourteen zeros, is absent from GetInterfaces and from the combo.
                                If objInterfaceInfoRec.MacAddress.Length > 0 Then
                                    cLog.Log(szAppPath, eLogType, "In GetInterfaceInfo Got Interface: " & objInterfaceInfoRec.InterFaceName & " State: " & objInterfaceInfoRec.OperationalStatus & " Mac: " & objInterfaceInfoRec.MacAddress)
                                    m_CollInterfaces.Add(objInterfaceInfoRec)
                                End If

                            End If
                        Next
                    End If
                End If
                ' Same rule as in GetFFInfo: finding nothing drops the shared snapshot so the next
                ' call re-enumerates.
                If m_CollInterfaces.Count = 0 Then
                    m_objInterfaces = Nothing
                End If
            Catch ex As Exception
            End Try
            If m_CollInterfaces.Count > 0 Then
                Return True
            End If
            Return False
        End Function

        Private Function MakeBroadcast(ByVal szIP As String, ByVal szSubNet As String) As String
            Dim arrIpAddress() As String
            Dim arrSub() As String
            Dim arrBroadCast(3) As String
            Dim szBroadCast As String = String.Empty
            Try
                arrIpAddress = Split(szIP, ".")
            Catch ex As Exception
                arrIpAddress = Nothing
            End Try
            If arrIpAddress IsNot Nothing Then
                If arrIpAddress.Length = 4 Then
                    Try
                        arrSub = Split(szSubNet, ".")
                        For loop1 As Integer = 0 To 3
                            ' Not applied to a Byte gives an 8-bit complement that stays a Byte,
                            ' so Not 255 is 0 and Not 0 is 255, and the OR of two bytes stays
                            ' within 0 to 255.
                            arrBroadCast(loop1) = (Convert.ToByte((Convert.ToByte(arrIpAddress(loop1), 10)) Or (Not (Convert.ToByte(arrSub(loop1), 10))))).ToString()
                        Next
                        szBroadCast = Join(arrBroadCast, ".")
                    Catch ex As Exception

                    End Try

                End If
            End If
            Return szBroadCast
        End Function

        Private Sub GetCFInfo(ByVal szAppPath As String, ByVal bReset As Boolean, ByVal szNICName As String, eLog As cLog.eLogType)

        End Sub


    End Class
End Namespace
