' Maps one terminal's configuration between the EcrConfig table and a cECRRec object, and fills
' the combo boxes used to edit that configuration. The first constructor builds the shared field,
' program and index descriptions once, and every instance then reuses them through the overridden
' FieldInfo, ProgramInfo and IndexInfo properties. SaveEcrRec, UpdateConfig and CleanUpRecords
' each open the whole table and treat it as a single terminal row: the two save methods edit the
' first row, or add one when the table is empty, and CleanUpRecords deletes every row except the
' one with the lowest ID. LoadEcrRec reads whatever row the recordset is already on, so the caller
' must open and position it first. The shared Init methods only build combo lists whose ItemData
' holds the enum value that a setting stores.
Imports CustomControl
Imports System.Reflection
Imports System.Management
Imports System.Net
Imports Newtonsoft.Json

''' <summary>
''' Each instance is a recordset over the table named in the constructor. Open, Edit, AddNew,
''' Update, Close and the typed readers such as IntValue are called unqualified on that same
''' recordset, so the methods below share its current table and row.
''' </summary>
Public Class cTerminalConfig
    Inherits cRecordset


    ''' <summary>
    ''' Column descriptions for EcrConfig. They are shared by all instances, filled once by the
    ''' first call to New, and handed out unchanged by FieldInfo.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    ''' <summary>
    ''' Program option entry for terminal configuration. It is created once in New and returned by
    ''' ProgramInfo.
    ''' </summary>
    Private Shared m_CollProgramInfo As cCollection
    ''' <summary>
    ''' Index definitions, which hold a single index over EcrNo. They are built once in New and
    ''' returned by IndexInfo.
    ''' </summary>
    Private Shared m_CollIndexes As cCollection

    ''' <summary>
    ''' Shared lock object. getSubNetMask holds it for the whole adapter query and calculation, so
    ''' only one thread at a time runs that code across every instance.
    ''' </summary>
    Private Shared m_SyncLock As New Object
    Private Shared m_szSerialNumber As String = String.Empty


    ''' <summary>
    ''' This is an instance property, so the constructor has already run and the shared index
    ''' collection is set by the time it is read.
    ''' </summary>
    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property

    ''' <summary>
    ''' As with IndexInfo, the constructor has already created the shared program collection before
    ''' any instance can read it.
    ''' </summary>
    Public Overrides ReadOnly Property ProgramInfo() As cCollection
        Get

            Return (m_CollProgramInfo)
        End Get
    End Property

    ''' <summary>
    ''' Returns the shared field collection that New filled. The column names in it are the keys
    ''' used by SaveEcrRec and LoadEcrRec.
    ''' </summary>
    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property

    ''' <summary>
    ''' Turns a till model value into the text shown to users, and InitTillModelCombo takes its list
    ''' text from here. Renaming a case therefore changes the combo text too. Every model with a
    ''' case here also has exactly one entry in that combo.
    ''' </summary>
    Public Shared ReadOnly Property ModelDisplayString(ByVal eModel As cECRRec.eTillModels) As String
        Get
            Select Case eModel
                Case cECRRec.eTillModels.eAures
                    Return "Aures"
                Case cECRRec.eTillModels.eAures55
                    Return "Aures 55"
                Case cECRRec.eTillModels.eJ2580
                    Return "J2 580"
                Case cECRRec.eTillModels.eNONE
                    Return "None"
                Case cECRRec.eTillModels.ePT6200
                    Return "PT-6200"
                Case cECRRec.eTillModels.eJ2650
                    Return "J2 650"
                Case cECRRec.eTillModels.eJ2615
                    Return "J2 615"
                Case cECRRec.eTillModels.eOxhooU356WLC
                    Return "Oxhoo U356WLC"
                Case cECRRec.eTillModels.eOxhooU190BLC
                    Return "Oxhoo U190BLC"
                Case cECRRec.eTillModels.eFLYTECH455
                    Return "FlyTech 455"
                Case cECRRec.eTillModels.eSP1060
                    Return "SP-1060"
                Case cECRRec.eTillModels.eSP5514
                    Return "SP-5514"
                Case cECRRec.eTillModels.eMicrosWS6
                    Return "Micros WS6"
                Case cECRRec.eTillModels.eJ2630
                    Return "J2 630"
                Case cECRRec.eTillModels.eJ2680
                    Return "J2 680"
                Case cECRRec.eTillModels.eJ2225
                    Return "J2 225"
                Case cECRRec.eTillModels.eJ2240
                    Return "J2 240"
                Case cECRRec.eTillModels.eSTA10
                    Return "Tec ST-A10"
                Case cECRRec.eTillModels.eSTA12
                    Return "Tec ST-A12"
                Case cECRRec.eTillModels.eSTA20
                    Return "Tec ST-A20"
                Case cECRRec.eTillModels.ePT6800
                    Return "PT-6800"
                Case cECRRec.eTillModels.ePT6900
                    Return "PT-6900"
                Case cECRRec.eTillModels.ePT6212
                    Return "PT-6212"
                Case cECRRec.eTillModels.ePT6315C
                    Return "PT-6315C"
                Case cECRRec.eTillModels.ePT6515
                    Return "PT-6515"
                Case cECRRec.eTillModels.eSharpUPX500
                    Return "Sharp UP-X500"
                Case cECRRec.eTillModels.eSharpUPV5500
                    Return "Sharp UP-V5500"
                Case cECRRec.eTillModels.ePoindus715
                    Return "Poindus-715"
                Case cECRRec.eTillModels.ePoindus715s
                    Return "Poindus-715s"
                Case cECRRec.eTillModels.eDigiPosTPC
                    Return "DigiPos TPC"
                Case cECRRec.eTillModels.eOdysse2
                    Return "Odysse 2"
                Case cECRRec.eTillModels.eElios
                    Return "Aures Elios"
                Case cECRRec.eTillModels.eIBMSurePos500
                    Return "IBM SurePos 500"
                Case cECRRec.eTillModels.eFrontier1478
                    Return "Frontier 1478"
                Case cECRRec.eTillModels.eTabletPC
                    Return "Tablet PC"
                Case cECRRec.eTillModels.eAuresSango
                    Return "Aures Sango"
                Case cECRRec.eTillModels.eVariPOS815
                    Return "VariPOS-815"
                Case cECRRec.eTillModels.eVariPOS815s
                    Return "VariPOS-815s"
                Case cECRRec.eTillModels.eFEC_RP3500
                    Return "FEC RP3500"
                Case cECRRec.eTillModels.eFEC_PP9645
                    Return "FEC PP9645"
                Case cECRRec.eTillModels.eFEC_PP9635C
                    Return "FEC PP9635C"
                Case cECRRec.eTillModels.eDigiPosA300
                    Return "DigiPos A300"
                Case cECRRec.eTillModels.ePTSP1000C
                    Return "PT-SP1000C"
                Case cECRRec.eTillModels.ePTSP1030
                    Return "PT-SP1030"
                Case cECRRec.eTillModels.eStandardPC
                    Return "Standard PC"
                Case cECRRec.eTillModels.ePosiFlexKS7215
                    Return "PosiFlex KS-7215"
                Case cECRRec.eTillModels.ePosBankAnyshopD5
                    Return "PosBank Anyshop D5"
                Case cECRRec.eTillModels.eAuresWTouch
                    Return "Aures W-Touch"
                Case cECRRec.eTillModels.eSAM4STitan150160
                    Return "Sam4s Titan 150/160"
                Case cECRRec.eTillModels.eDataVanG615S
                    Return "Datavan G-615S"
                Case cECRRec.eTillModels.ePoindus240
                    Return "Poindus-240"
                Case cECRRec.eTillModels.eVariPOS850
                    Return "VariPOS-850"
                Case cECRRec.eTillModels.eOKPOS_KPOS
                    Return "OKPOS - KPOS"
                Case cECRRec.eTillModels.ePAT_120
                    Return "PAT-120"
                Case cECRRec.eTillModels.eTC_TOUCH_A8
                    Return "TC-TOUCH-A8"
                Case cECRRec.eTillModels.ePoindus256A_PE24
                    Return "Poindus 256A-PE24"
                Case cECRRec.eTillModels.ePoindus750_PE24
                    Return "Poindus 750-PE24"
                Case cECRRec.eTillModels.ePoindusPT56_PE24
                    Return "Poindus PT56-PE24"
                ' Reached for any value with no case above, including a number read from the
                ' database that matches no enum member.
                Case Else
                    Return "Unknown"
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Appends one row per card payment bill system. Each row shows a name in column 1 and carries
    ''' the matching eEFTBillSystem value in ItemData, so the caller reads the choice back from the
    ''' selected item's data, not its text. The list is not cleared first, so the combo should be
    ''' empty on entry, and no item is selected on return.
    ''' </summary>
    Public Shared Sub InitComEFTBillSystem(ByRef objCombo As CustomControl.ComboBoxEx)


        ' Sets up column 1, at width 500, before any item writes text into it.
        objCombo.AddCol(1, 500)

        ' BeginUpdate and the matching EndUpdate bracket the adds so the list is not repainted
        ' after each one. The two calls must stay paired.
        objCombo.BeginUpdate()

        Dim objItem As CustomControl.ComboBoxExItem

        ' Items appear in the order they are added here, not in enum order. What gets saved is
        ' ItemData, so reordering these blocks does not change any stored value.
        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "Verifone"
        objItem.ItemData = cECRRec.eEFTBillSystem.eVerifone
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "Paymentsense Cloud"
        objItem.ItemData = cECRRec.eEFTBillSystem.ePaymentSenseCloud
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "WorldPay"
        objItem.ItemData = cECRRec.eEFTBillSystem.eWorldPay
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "SagePay"
        objItem.ItemData = cECRRec.eEFTBillSystem.eSagePay
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "Verifone Engage PAT"
        objItem.ItemData = cECRRec.eEFTBillSystem.eVerifoneEngage
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "Global Pay PAT"
        objItem.ItemData = cECRRec.eEFTBillSystem.eGlobalPayPAT
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "Verifone Psdk"
        objItem.ItemData = cECRRec.eEFTBillSystem.eVerifonePsdk
        objCombo.Items.Add(objItem)

        objCombo.EndUpdate()

    End Sub

    ''' <summary>
    ''' Builds the rear display style list the same way: two rows whose ItemData is the eRearLCDType
    ''' value that SaveEcrRec writes to RearLCDDisplayType. Like InitComEFTBillSystem, it appends
    ''' without clearing and leaves nothing selected.
    ''' </summary>
    Public Shared Sub InitRearLCDDisplayType(ByRef objCombo As CustomControl.ComboBoxEx)


        objCombo.AddCol(1, 500)

        objCombo.BeginUpdate()

        Dim objItem As CustomControl.ComboBoxExItem

        ' The two styles are shown as "2 Line" and "Journal". LoadEcrRec casts the stored integer
        ' straight back to eRearLCDType.
        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "2 Line"
        objItem.ItemData = cECRRec.eRearLCDType.e2Line
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "Journal"
        objItem.ItemData = cECRRec.eRearLCDType.eJournal
        objCombo.Items.Add(objItem)

        objCombo.EndUpdate()

    End Sub

    ''' <summary>
    ''' Fills the till model list with every model that ModelDisplayString names, each exactly once,
    ''' and takes the text from that property so the two cannot disagree. Unlike the two methods
    ''' above, it clears existing items first, so repeated calls do not duplicate the 58 entries. It
    ''' ends by selecting the None entry.
    ''' </summary>
    Public Shared Sub InitTillModelCombo(ByRef objCombo As CustomControl.ComboBoxEx)

        objCombo.Items.Clear()
        objCombo.AddCol(1, 300)

        Dim objItem As CustomControl.ComboBoxExItem

        ' The order is fixed by hand: None and the standard PC come first, then the rest in the
        ' order written. The enum's numeric order plays no part.
        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eNONE)
        objItem.ItemData = cECRRec.eTillModels.eNONE
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eStandardPC)
        objItem.ItemData = cECRRec.eTillModels.eStandardPC
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eAures)
        objItem.ItemData = cECRRec.eTillModels.eAures
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eJ2580)
        objItem.ItemData = cECRRec.eTillModels.eJ2580
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eAures55)
        objItem.ItemData = cECRRec.eTillModels.eAures55
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.ePT6200)
        objItem.ItemData = cECRRec.eTillModels.ePT6200
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eJ2650)
        objItem.ItemData = cECRRec.eTillModels.eJ2650
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eJ2615)
        objItem.ItemData = cECRRec.eTillModels.eJ2615
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eJ2630)
        objItem.ItemData = cECRRec.eTillModels.eJ2630
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eJ2680)
        objItem.ItemData = cECRRec.eTillModels.eJ2680
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eJ2225)
        objItem.ItemData = cECRRec.eTillModels.eJ2225
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eJ2240)
        objItem.ItemData = cECRRec.eTillModels.eJ2240
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eSTA10)
        objItem.ItemData = cECRRec.eTillModels.eSTA10
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eSTA12)
        objItem.ItemData = cECRRec.eTillModels.eSTA12
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eSTA20)
        objItem.ItemData = cECRRec.eTillModels.eSTA20
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.ePT6800)
        objItem.ItemData = cECRRec.eTillModels.ePT6800
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.ePT6900)
        objItem.ItemData = cECRRec.eTillModels.ePT6900
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.ePT6212)
        objItem.ItemData = cECRRec.eTillModels.ePT6212
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.ePT6315C)
        objItem.ItemData = cECRRec.eTillModels.ePT6315C
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.ePT6515)
        objItem.ItemData = cECRRec.eTillModels.ePT6515
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eSharpUPX500)
        objItem.ItemData = cECRRec.eTillModels.eSharpUPX500
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eSharpUPV5500)
        objItem.ItemData = cECRRec.eTillModels.eSharpUPV5500
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.ePoindus715)
        objItem.ItemData = cECRRec.eTillModels.ePoindus715
        objCombo.Items.Add(objItem)

        ' VB identifiers are case-insensitive, so ePoindus715S here is the same member as
        ' ePoindus715s in ModelDisplayString.
        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.ePoindus715S)
        objItem.ItemData = cECRRec.eTillModels.ePoindus715S
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eDigiPosTPC)
        objItem.ItemData = cECRRec.eTillModels.eDigiPosTPC
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eOdysse2)
        objItem.ItemData = cECRRec.eTillModels.eOdysse2
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eElios)
        objItem.ItemData = cECRRec.eTillModels.eElios
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eIBMSurePos500)
        objItem.ItemData = cECRRec.eTillModels.eIBMSurePos500
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eFrontier1478)
        objItem.ItemData = cECRRec.eTillModels.eFrontier1478
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eTabletPC)
        objItem.ItemData = cECRRec.eTillModels.eTabletPC
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eAuresSango)
        objItem.ItemData = cECRRec.eTillModels.eAuresSango
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eAuresWTouch)
        objItem.ItemData = cECRRec.eTillModels.eAuresWTouch
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eVariPOS815)
        objItem.ItemData = cECRRec.eTillModels.eVariPOS815
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eVariPOS815s)
        objItem.ItemData = cECRRec.eTillModels.eVariPOS815s
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eFEC_RP3500)
        objItem.ItemData = cECRRec.eTillModels.eFEC_RP3500
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eFEC_PP9645)
        objItem.ItemData = cECRRec.eTillModels.eFEC_PP9645
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eFEC_PP9635C)
        objItem.ItemData = cECRRec.eTillModels.eFEC_PP9635C
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eDigiPosA300)
        objItem.ItemData = cECRRec.eTillModels.eDigiPosA300
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.ePTSP1000C)
        objItem.ItemData = cECRRec.eTillModels.ePTSP1000C
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.ePTSP1030)
        objItem.ItemData = cECRRec.eTillModels.ePTSP1030
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.ePosiFlexKS7215)
        objItem.ItemData = cECRRec.eTillModels.ePosiFlexKS7215
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.ePosBankAnyshopD5)
        objItem.ItemData = cECRRec.eTillModels.ePosBankAnyshopD5
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eSAM4STitan150160)
        objItem.ItemData = cECRRec.eTillModels.eSAM4STitan150160
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eDataVanG615S)
        objItem.ItemData = cECRRec.eTillModels.eDataVanG615S
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eOxhooU356WLC)
        objItem.ItemData = cECRRec.eTillModels.eOxhooU356WLC
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eOxhooU190BLC)
        objItem.ItemData = cECRRec.eTillModels.eOxhooU190BLC
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eFLYTECH455)
        objItem.ItemData = cECRRec.eTillModels.eFLYTECH455
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eSP1060)
        objItem.ItemData = cECRRec.eTillModels.eSP1060
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eSP5514)
        objItem.ItemData = cECRRec.eTillModels.eSP5514
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eMicrosWS6)
        objItem.ItemData = cECRRec.eTillModels.eMicrosWS6
        objCombo.Items.Add(objItem)


        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.ePoindus240)
        objItem.ItemData = cECRRec.eTillModels.ePoindus240
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eOKPOS_KPOS)
        objItem.ItemData = cECRRec.eTillModels.eOKPOS_KPOS
        objCombo.Items.Add(objItem)


        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.ePAT_120)
        objItem.ItemData = cECRRec.eTillModels.ePAT_120
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eTC_TOUCH_A8)
        objItem.ItemData = cECRRec.eTillModels.eTC_TOUCH_A8
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.eVariPOS850)
        objItem.ItemData = cECRRec.eTillModels.eVariPOS850
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.ePoindus256A_PE24)
        objItem.ItemData = cECRRec.eTillModels.ePoindus256A_PE24
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.ePoindus750_PE24)
        objItem.ItemData = cECRRec.eTillModels.ePoindus750_PE24
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = EposDatabase.cTerminalConfig.ModelDisplayString(cECRRec.eTillModels.ePoindusPT56_PE24)
        objItem.ItemData = cECRRec.eTillModels.ePoindusPT56_PE24
        objCombo.Items.Add(objItem)

        ' Selects by ItemData rather than by position, so the default stays on None wherever that
        ' entry sits in the list.
        objCombo.SelectedItemData = cECRRec.eTillModels.eNONE

    End Sub

    ''' <summary>
    ''' Sets the table names, then fills the shared program, field and index collections on the
    ''' first construction only. Later instances skip each block because its shared field is already
    ''' set. Each block is tested on its own, so one collection can be built without touching the
    ''' others.
    ''' </summary>
    Public Sub New()

        ' The base constructor runs before TableName and RenvaDexTableName are assigned.
        MyBase.New()

        ' The recordset's table, EcrConfig, is also named Tills through RenvaDexTableName.
        TableName = "EcrConfig"
        RenvaDexTableName = "Tills"

        ' Guarded by Nothing, so the program entry is registered once per process, not once per
        ' instance.
        If m_CollProgramInfo Is Nothing Then

            m_CollProgramInfo = New cCollection

            ' Registers the terminal configuration option under the form name frmConfig. The
            ' remaining literals are passed by position, so each keeps its meaning only by its
            ' place in the list.
            AddProg(cProgramItems.enumProgramOptions.eTerminalConfig, "Terminal Configuration", "frmConfig", 0, False, False, False, False, False, True, True, False, String.Empty, False, String.Empty)
        End If

        ' The column names registered here appear again as string keys in SaveEcrRec and
        ' LoadEcrRec. A column renamed here must be renamed in both of those methods too.
        If m_FieldInfo Is Nothing Then

            m_FieldInfo = New cCollection

            ' Each call gives the column name, its type, 0, a size, False and a second name. ID is
            ' the key column. ID, LastEndOfDay, BusinessDay, TerminalToSendSalesTo,
            ' DefaultEFTDevice, HandHeldQtrScreen and BilManagerEFTBillReleaseTimeout are the
            ' columns with no second name.
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            ' EcrNo is the only column covered by the index defined below, and both SaveEcrRec and
            ' UpdateConfig write it.
            AddField("EcrNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "TillNum")
            AddField("EcrDescription", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "Description")
            ' IPAddress is written only by UpdateConfig and is not read by LoadEcrRec. Width 15
            ' fits a dotted address as long as 255.255.255.255.
            AddField("IPAddress", cFieldInfo.enumdbFieldType.StringField, 0, 15, False, "IPAddress")
            AddField("LastEndOfDay", cFieldInfo.enumdbFieldType.SmallDateTime, 0, 16, False, String.Empty)
            AddField("BusinessDay", cFieldInfo.enumdbFieldType.SmallDateTime, 0, 16, False, String.Empty)
            AddField("TillModel", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "TillModel")
            AddField("ReceiptPrinter", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ReceiptPrinter")
            AddField("Location", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "POSLocationNo")
            ' IsMaster is a bit column that takes a Boolean on save and is read back with
            ' BoolValue.
            AddField("IsMaster", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "IsMaster")
            AddField("DefaultKeyboardLevel", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "DefaultKeyboardLevel")
            AddField("DefaultPriceLevel", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "DefaultPriceLevel")
            AddField("DefaultFloorPlan", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "DefaultFloorPlan")
            AddField("ClerkTimeOut", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ClerkTimeOut")
            AddField("VLanNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "VLanNo")
            ' EnabledPrinters, and EnabledKVs further down, each hold sixteen on/off flags packed
            ' into one number by ConvertFlagToDecimal in SaveEcrRec.
            AddField("EnabledPrinters", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "EnabledPrinters")
            AddField("LicenceNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "LicenceNo")
            ' Flags1, Flags2 and Flags3 take cECRRec's raw m_lFlags1 to m_lFlags3 values. This
            ' class stores and reloads them as whole numbers without looking at individual bits.
            AddField("Flags1", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "Flags1")
            AddField("LocalRange", cFieldInfo.enumdbFieldType.StringField, 0, 15, False, "DefaultNetwork")
            AddField("DefaultSeatArea", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "DefaultSeatArea")
            AddField("QSTopKeyboard", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "QSTopKeyboard")
            AddField("QSBottomKeyboard", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "QSBottomKeyboard")
            AddField("TerminalToSendSalesTo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            AddField("OciusUserID", cFieldInfo.enumdbFieldType.StringField, 0, 10, False, "OciusUserID")
            AddField("OciusUserPin", cFieldInfo.enumdbFieldType.StringField, 0, 10, False, "OciusUserPin")
            AddField("OciusAccountNo", cFieldInfo.enumdbFieldType.StringField, 0, 10, False, "OciusAccountNo")
            AddField("OciusAccountID", cFieldInfo.enumdbFieldType.StringField, 0, 10, False, "OciusAccountID")
            AddField("EnabledKVs", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "EnabledKVs")
            AddField("DefaultEFTDevice", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            AddField("DefaultFunctionBarPage", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "DefaultFunctionBarPage")
            AddField("ScreenSaverPlanLevel", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "ScreenSaverPlanLevel")
            AddField("Flags2", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "Flags2")
            AddField("ScreenSaverStartTime", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ScreenSaverStartTime")
            AddField("ButtonTheme", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ButtonTheme")
            AddField("ClerkLogoffAfterSale", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "ClerkLogoffAfterSale")
            AddField("CompulsoryTables", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "CompulsoryTables")
            AddField("ClerkLogonLoadsTablePlan", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "ClerkLogonLoadsTablePlan")
            AddField("DefaultPaymentScreenPage", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "DefaultPaymentScreenPage")
            AddField("BillManagerMediaNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "BillManagerMediaNo")
            AddField("HandHeldQtrScreen", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, String.Empty)
            ' NetworkInterface allows 70 characters, the widest string column after LocalApp1 at
            ' 250.
            AddField("NetworkInterface", cFieldInfo.enumdbFieldType.StringField, 0, 70, False, "NetAdaptor")
            ' ReceiptHeader1 to ReceiptHeader5 map to ReceiptHeaderText(1) to ReceiptHeaderText(5)
            ' on cECRRec in both save and load. Each is 45 characters wide.
            AddField("ReceiptHeader1", cFieldInfo.enumdbFieldType.nVarCharField, 0, 45, False, "ReceiptHeader1")
            AddField("ReceiptHeader2", cFieldInfo.enumdbFieldType.nVarCharField, 0, 45, False, "ReceiptHeader2")
            AddField("ReceiptHeader3", cFieldInfo.enumdbFieldType.nVarCharField, 0, 45, False, "ReceiptHeader3")
            AddField("ReceiptHeader4", cFieldInfo.enumdbFieldType.nVarCharField, 0, 45, False, "ReceiptHeader4")
            AddField("ReceiptHeader5", cFieldInfo.enumdbFieldType.nVarCharField, 0, 45, False, "ReceiptHeader5")
            AddField("OverrideGlobalFlagsReceipt", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "OverrideGlobalFlagsReceipt")
            AddField("BillManagerPrinterNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "BillManagerPrinterNo")
            AddField("PosMode", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "PosMode")
            AddField("KeyGap", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KeyGap")
            AddField("BillManagerCashMediaNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "BillManagerCashMediaNo")
            AddField("Flags3", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "Flags3")
            AddField("RearLCDDisplayType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "RearLCDDisplayType")
            AddField("MasterConnectAutoRetrys", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "MasterConnectAutoRetrys")
            AddField("BillManagerEFTSystem", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "BillManagerEFTSystem")
            AddField("PepperTerminalCode", cFieldInfo.enumdbFieldType.StringField, 0, 30, False, "PepperTillID")
            AddField("BillManagerTimeout", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "BillManagerTimeout")
            AddField("BillManagerPortNo", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "BillManagerPortNo")
            AddField("LocalApp1", cFieldInfo.enumdbFieldType.VarCharField, 0, 250, False, "LocalApp1")
            AddField("BillManagerIP", cFieldInfo.enumdbFieldType.VarCharField, 0, 20, False, "BillManagerIP")
            AddField("BillManagerClerkType", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "BillManagerClerkType")
            AddField("MainMenuKeyboard", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "MainMenuKeyboard")
            AddField("ScreenSaver", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "ScreenSaver")
            AddField("KioskTableNo", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "KioskTableNo")
            AddField("RoomSiteID", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "RoomSiteID")
            AddField("BillManagerRetrys", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "BillManagerRetrys")
            AddField("FontSize", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "FontSize")
            AddField("JournalFontSize", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "JournalFontSize")
            AddField("HeaderFontSize", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "HeaderFontSize")
            AddField("KeyTextFontSize", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "KeyTextFontSize")
            AddField("SubTotalFontSize", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "SubTotalFontSize")
            AddField("MasterConnectTimeout", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "MasterConnectTimeout")
            ' The single "l" in BilManagerEFTBillReleaseTimeout is part of the column name.
            ' SaveEcrRec and LoadEcrRec spell it the same way, and all three must keep matching.
            AddField("BilManagerEFTBillReleaseTimeout", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            AddField("SalesModeTimeOut", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "SalesModeTimeOut")
            AddField("RearJournalFontSize", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "RearJournalFontSize")

        End If

        ' Defines one index, number 1, over EcrNo alone.
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection

            ' szFields(0) declares a one-element array, because a VB array bound gives the upper
            ' index, not the count.
            Dim szFields(0) As String
            szFields(0) = "EcrNo"

            AddIndex(1, szFields, False)
        End If
    End Sub


    ''' <summary>
    ''' Overridden with an empty body, so calling UpdateCache on this recordset has no effect.
    ''' </summary>
    Public Overrides Sub UpdateCache()


    End Sub

    ''' <summary>
    ''' Writes every configurable setting from objEcr into the table's first row, adding a row when
    ''' the table is empty, and returns the result of Update. A Nothing argument leaves through Exit
    ''' Function before bOK is used, so the function returns Boolean's default, False. IPAddress and
    ''' LastEndOfDay are not written, so their stored values survive a save.
    ''' </summary>
    Public Function SaveEcrRec(ByRef objEcr As cECRRec) As Boolean

        Dim bOK As Boolean = False

        If objEcr Is Nothing Then Exit Function

        ' The query has no WHERE clause, so the row edited is whichever one the table returns
        ' first. CleanUpRecords cuts the table down to a single row, which keeps that choice
        ' unambiguous.
        If Open("Select * From " & Me.TableName, False) = True Then

            ' EOF straight after Open means the table is empty, so a new row is added. Otherwise
            ' the current (first) row is edited in place.
            If Me.EOF Then
                AddNew()
            Else
                Edit()
            End If

            Fields("LocalRange") = objEcr.LocalRange
            Fields("EcrNo") = objEcr.EcrNo
            Fields("EcrDescription") = objEcr.Description
            Fields("IsMaster") = objEcr.IsMaster
            Fields("ReceiptPrinter") = objEcr.ReceiptPrinter
            Fields("Location") = objEcr.EcrLocation
            Fields("DefaultKeyboardLevel") = objEcr.DefaultKeyboardLevel
            Fields("DefaultPriceLevel") = objEcr.DefaultPriceLevel
            Fields("DefaultFloorPlan") = objEcr.DefaultFloorPlanLevel
            Fields("ClerkTimeOut") = objEcr.ClerkTimeOut
            Fields("SalesModeTimeOut") = objEcr.SalesModeTimeOut
            Fields("VLanNo") = objEcr.VLan
            Fields("RearJournalFontSize") = objEcr.RearJournalFontSize

            ' Only dates after 1900 are written. An unset date such as DateTime's default, whose
            ' year is 1, leaves the stored BusinessDay as it was instead of overwriting it.
            If objEcr.BusinessDate.Year > 1900 Then
                Fields("BusinessDay") = objEcr.BusinessDate
            End If
            Fields("TillModel") = objEcr.EcrModel
            Fields("LicenceNo") = objEcr.LicenceNo
            Fields("Flags1") = objEcr.m_lFlags1
            Fields("Flags2") = objEcr.m_lFlags2
            Fields("Flags3") = objEcr.m_lFlags3
            Fields("DefaultSeatArea") = objEcr.DefaultSeatArea

            Fields("QSTopKeyboard") = objEcr.QuickServiceTopKeyboard
            Fields("QSBottomKeyboard") = objEcr.QuickServiceBottomKeyboard
            ' m_lDefaultEFTDeviceNo and the three flag members are read directly rather than
            ' through properties, mirroring the direct assignments in LoadEcrRec.
            Fields("DefaultEFTDevice") = objEcr.m_lDefaultEFTDeviceNo
            Fields("NetworkInterface") = objEcr.NetWorkInterface

            Fields("TerminalToSendSalesTo") = objEcr.SendSalesToTerminal

            Fields("OciusAccountID") = objEcr.OciusAccountID
            Fields("OciusAccountNo") = objEcr.OciusAccountNo
            Fields("OciusUserPin") = objEcr.OciusUserPin
            Fields("OciusUserID") = objEcr.OciusUserID
            Fields("DefaultFunctionBarPage") = objEcr.DefaultFunctionBarPage
            Fields("DefaultPaymentScreenPage") = objEcr.DefaultPaymentScreenPage
            Fields("ScreenSaverPlanLevel") = objEcr.ScreenSaverPlanLevel
            Fields("KioskTableNo") = objEcr.KioskTableNo
            Fields("ScreenSaverStartTime") = objEcr.ScreenSaverTimeout
            Fields("ButtonTheme") = objEcr.ButtonTheme
            Fields("ClerkLogoffAfterSale") = objEcr.ClerkLogoffAfterSale
            Fields("CompulsoryTables") = objEcr.CompulsoryTables
            Fields("ClerkLogonLoadsTablePlan") = objEcr.ClerkLogonLoadsTablePlan
            Fields("BillManagerMediaNo") = objEcr.BillManagerEFTMediaNo()
            Fields("BilManagerEFTBillReleaseTimeout") = objEcr.BilManagerEFTBillReleaseTimeout()
            Fields("BillManagerCashMediaNo") = objEcr.BillManagerCashMediaNo
            Fields("RoomSiteID") = objEcr.RoomSiteID
            Fields("PepperTerminalCode") = objEcr.PepperTerminalCode
            Fields("MasterConnectAutoRetrys") = objEcr.MasterConnectRetrys
            Fields("MasterConnectTimeout") = objEcr.MasterConnectTimeoutSeconds
            Fields("BillManagerRetrys") = objEcr.BillManagerRetrys
            Fields("FontSize") = objEcr.FontSize
            Fields("JournalFontSize") = objEcr.JournalFontSize
            Fields("HeaderFontSize") = objEcr.HeaderFontSize
            Fields("KeyTextFontSize") = objEcr.KeyTextFontSize
            Fields("SubTotalFontSize") = objEcr.SubTotalFontSize
            Fields("BillManagerTimeout") = objEcr.BillManagerTimeout()
            Fields("BillManagerPortNo") = objEcr.BillManagerPortNo
            Fields("LocalApp1") = objEcr.LocalApp1
            Fields("ScreenSaver") = objEcr.ScreenSaver
            Fields("KioskTableNo") = objEcr.KioskTableNo
            Fields("BillManagerIP") = objEcr.BillManagerIP
            Fields("ScreenSaver") = objEcr.ScreenSaver
            Fields("BillManagerPrinterNo") = objEcr.BillManagerPrinterNo
            Fields("BillManagerClerkType") = objEcr.BillManagerClerkType
            Fields("MainMenuKeyboard") = objEcr.MainMenuKeyboard
            Fields("PosMode") = objEcr.PosMode
            Fields("KeyGap") = objEcr.KeyGap
            Fields("RearLCDDisplayType") = objEcr.RearLCDDisplayType
            Fields("BillManagerEFTSystem") = objEcr.BillManagerEFTSystem
            Fields("HandHeldQtrScreen") = objEcr.HandHeldQtrScreen
            Fields("ReceiptHeader1") = objEcr.ReceiptHeaderText(1)
            Fields("ReceiptHeader2") = objEcr.ReceiptHeaderText(2)
            Fields("ReceiptHeader3") = objEcr.ReceiptHeaderText(3)
            Fields("ReceiptHeader4") = objEcr.ReceiptHeaderText(4)
            Fields("ReceiptHeader5") = objEcr.ReceiptHeaderText(5)
            Fields("OverrideGlobalFlagsReceipt") = objEcr.OverrideGlobalFlagsReceipt
            ' Reads the sixteen printer flags through objEcr's default indexer, slots 1 to 16, and
            ' packs them into one number. LoadEcrRec unpacks the column into the same slots, so
            ' the argument order must match in both places.
            Fields("EnabledPrinters") = ConvertFlagToDecimal(objEcr(1), objEcr(2), objEcr(3), objEcr(4), objEcr(5), objEcr(6), objEcr(7), objEcr(8), objEcr(9), objEcr(10), objEcr(11), objEcr(12), objEcr(13), objEcr(14), objEcr(15), objEcr(16))
            ' Packs the sixteen EnabledKVs slots the same way. The order must match the
            ' ConvertDecimalToFlag call in LoadEcrRec.
            Fields("EnabledKVs") = ConvertFlagToDecimal(objEcr.EnabledKVs(1), objEcr.EnabledKVs(2), objEcr.EnabledKVs(3), objEcr.EnabledKVs(4), objEcr.EnabledKVs(5), objEcr.EnabledKVs(6), objEcr.EnabledKVs(7), objEcr.EnabledKVs(8), objEcr.EnabledKVs(9), objEcr.EnabledKVs(10), objEcr.EnabledKVs(11), objEcr.EnabledKVs(12), objEcr.EnabledKVs(13), objEcr.EnabledKVs(14), objEcr.EnabledKVs(15), objEcr.EnabledKVs(16))
            ' The method's result is whatever Update reports for this row.
            bOK = Update()
        End If
        ' Close sits outside the If, so the recordset is closed even when Open returned False.
        Close()

        Return (bOK)

    End Function

    ''' <summary>
    ''' Copies the row the recordset is on into objEcr. It does not open the table, so the caller
    ''' must have opened and positioned this recordset first. When objEcr is Nothing a new cECRRec
    ''' is created, and because the parameter is ByRef the caller's variable receives it. Every
    ''' loaded record is marked OnLine and tagged with the Net20 framework whatever the row holds.
    ''' </summary>
    Public Sub LoadEcrRec(ByVal szAppPath As String, ByRef objEcr As cECRRec)

        If objEcr Is Nothing Then
            objEcr = New cECRRec()
        End If


        ' LocalRange is assigned from the raw field value, not through StringValue as the other
        ' string columns are.
        objEcr.LocalRange = Fields("LocalRange")
        objEcr.OnLine = True
        objEcr.EcrNo = IntValue("EcrNo")
        objEcr.Description = StringValue("EcrDescription")
        objEcr.IsMaster = BoolValue("IsMaster")
        objEcr.ReceiptPrinter = IntValue("ReceiptPrinter")
        objEcr.EcrLocation = IntValue("Location")
        objEcr.DefaultKeyboardLevel = LongValue("DefaultKeyboardLevel")
        objEcr.DefaultPriceLevel = IntValue("DefaultPriceLevel")
        objEcr.DefaultFloorPlanLevel = IntValue("DefaultFloorPlan")
        objEcr.ClerkTimeOut = IntValue("ClerkTimeOut")
        objEcr.SalesModeTimeOut = IntValue("SalesModeTimeOut")
        objEcr.RearJournalFontSize = IntValue("RearJournalFontSize")
        objEcr.VLan = IntValue("VLanNo")
        ' BusinessDay is copied as stored, although SaveEcrRec only writes it for years after
        ' 1900.
        objEcr.BusinessDate = DateValue("BusinessDay")
        ' TillModel is read as a byte and then cast to the enum. A value with no matching member
        ' still casts, and ModelDisplayString shows it as "Unknown".
        objEcr.EcrModel = CType(ByteValue("TillModel"), cECRRec.eTillModels)
        objEcr.LicenceNo = LongValue("LicenceNo")
        objEcr.m_lFlags1 = LongValue("Flags1")
        objEcr.m_lFlags2 = LongValue("Flags2")
        objEcr.m_lFlags3 = LongValue("Flags3")
        objEcr.DefaultSeatArea = IntValue("DefaultSeatArea")
        objEcr.QuickServiceTopKeyboard = LongValue("QSTopKeyboard")
        objEcr.QuickServiceBottomKeyboard = LongValue("QSBottomKeyboard")
        ' These few columns are read through Fields with an extra argument, 0 here and 1 for the
        ' two page numbers below, rather than through a typed reader.
        objEcr.m_lDefaultEFTDeviceNo = Fields("DefaultEFTDevice", 0)
        objEcr.NetWorkInterface = StringValue("NetWorkInterface")


        objEcr.SendSalesToTerminal = Fields("TerminalToSendSalesTo", 0)

        objEcr.OciusAccountID = StringValue("OciusAccountID")
        objEcr.OciusAccountNo = StringValue("OciusAccountNo")
        objEcr.OciusUserPin = StringValue("OciusUserPin")
        objEcr.OciusUserID = StringValue("OciusUserID")
        objEcr.DefaultFunctionBarPage = Fields("DefaultFunctionBarPage", 1)
        objEcr.DefaultPaymentScreenPage = Fields("DefaultPaymentScreenPage", 1)
        objEcr.ScreenSaverPlanLevel = IntValue("ScreenSaverPlanLevel")
        objEcr.KioskTableNo = IntValue("KioskTableNo")
        objEcr.ScreenSaverTimeout = Fields("ScreenSaverStartTime")
        ' ButtonTheme goes through CInt before the cast to fsButton.Themes. The result is stored
        ' in ThisEcrButtonTheme, while SaveEcrRec reads objEcr.ButtonTheme when writing this
        ' column.
        objEcr.ThisEcrButtonTheme = CType(CInt(Fields("ButtonTheme")), CustomControl.fsButton.Themes)
        objEcr.ClerkLogoffAfterSale = CType(ByteValue("ClerkLogoffAfterSale"), cECRRec.eClerkLogoffAfterSale)
        objEcr.CompulsoryTables = CType(ByteValue("CompulsoryTables"), cECRRec.eCompulsoryTables)
        objEcr.ClerkLogonLoadsTablePlan = CType(ByteValue("ClerkLogonLoadsTablePlan"), cECRRec.eClerkLogonLoadsTablePlan)
        objEcr.BillManagerEFTMediaNo = IntValue("BillManagerMediaNo")
        objEcr.BilManagerEFTBillReleaseTimeout = IntValue("BilManagerEFTBillReleaseTimeout")
        objEcr.BillManagerCashMediaNo = IntValue("BillManagerCashMediaNo")
        objEcr.RoomSiteID = IntValue("RoomSiteID")
        objEcr.BillManagerPrinterNo = IntValue("BillManagerPrinterNo")
        objEcr.BillManagerClerkType = CType(IntValue("BillManagerClerkType"), cECRRec.eBillMgrClerkType)
        objEcr.MainMenuKeyboard = LongValue("MainMenuKeyboard")
        objEcr.PepperTerminalCode = StringValue("PepperTerminalCode")
        objEcr.MasterConnectRetrys = IntValue("MasterConnectAutoRetrys")
        objEcr.MasterConnectTimeoutSeconds = IntValue("MasterConnectTimeout")
        objEcr.BillManagerRetrys = IntValue("BillManagerRetrys")
        objEcr.FontSize = IntValue("FontSize")
        objEcr.JournalFontSize = IntValue("JournalFontSize")
        objEcr.HeaderFontSize = IntValue("HeaderFontSize")
        objEcr.KeyTextFontSize = IntValue("KeyTextFontSize")
        objEcr.SubTotalFontSize = IntValue("SubTotalFontSize")
        objEcr.BillManagerTimeout = IntValue("BillManagerTimeout")
        objEcr.BillManagerPortNo = IntValue("BillManagerPortNo")
        objEcr.LocalApp1 = StringValue("LocalApp1")
        objEcr.BillManagerIP = StringValue("BillManagerIP")
        objEcr.ScreenSaver = CType(IntValue("ScreenSaver"), CustomControl.ScreenSaver.enumMode)
        objEcr.KioskTableNo = IntValue("KioskTableNo")
        objEcr.PosMode = CType(ByteValue("PosMode"), cECRRec.eNumPosMode)
        objEcr.KeyGap = IntValue("KeyGap")
        objEcr.RearLCDDisplayType = CType(IntValue("RearLCDDisplayType"), cECRRec.eRearLCDType)
        objEcr.BillManagerEFTSystem = CType(IntValue("BillManagerEFTSystem"), cECRRec.eEFTBillSystem)
        objEcr.HandHeldQtrScreen = BoolValue("HandHeldQtrScreen")
        objEcr.ReceiptHeaderText(1) = StringValue("ReceiptHeader1")
        objEcr.ReceiptHeaderText(2) = StringValue("ReceiptHeader2")
        objEcr.ReceiptHeaderText(3) = StringValue("ReceiptHeader3")
        objEcr.ReceiptHeaderText(4) = StringValue("ReceiptHeader4")
        objEcr.ReceiptHeaderText(5) = StringValue("ReceiptHeader5")
        objEcr.OverrideGlobalFlagsReceipt = BoolValue("OverrideGlobalFlagsReceipt")
        ' Set to a fixed value because the table has no column for the framework type.
        objEcr.SoftwareFrameWork = cECRRec.SoftwareFrameWorkTypes.Net20
        ' InitIPDetails receives only the application path. It runs after every column value has
        ' been copied and before the printer and KV flags are unpacked.
        objEcr.InitIPDetails(szAppPath)
        ' Unpacks EnabledPrinters into objEcr(1) to objEcr(16), the reverse of the
        ' ConvertFlagToDecimal call in SaveEcrRec. The slot order must match there.
        ConvertDecimalToFlag(Fields("EnabledPrinters"), objEcr(1), objEcr(2), objEcr(3), objEcr(4), objEcr(5), objEcr(6), objEcr(7), objEcr(8), objEcr(9), objEcr(10), objEcr(11), objEcr(12), objEcr(13), objEcr(14), objEcr(15), objEcr(16))
        ' Unpacks EnabledKVs into EnabledKVs(1) to EnabledKVs(16), the reverse of its packing in
        ' SaveEcrRec.
        ConvertDecimalToFlag(Fields("EnabledKVs"), objEcr.EnabledKVs(1), objEcr.EnabledKVs(2), objEcr.EnabledKVs(3), objEcr.EnabledKVs(4), objEcr.EnabledKVs(5), objEcr.EnabledKVs(6), objEcr.EnabledKVs(7), objEcr.EnabledKVs(8), objEcr.EnabledKVs(9), objEcr.EnabledKVs(10), objEcr.EnabledKVs(11), objEcr.EnabledKVs(12), objEcr.EnabledKVs(13), objEcr.EnabledKVs(14), objEcr.EnabledKVs(15), objEcr.EnabledKVs(16))

    End Sub

    ''' <summary>
    ''' Writes only the identity and network columns (EcrNo, description, IP address, master flag,
    ''' location and VLAN) into the table's first row, adding a row when the table is empty. Every
    ''' other column is left untouched. It returns False for a Nothing argument or a failed Open,
    ''' otherwise the result of Update. Unlike SaveEcrRec, it writes IPAddress.
    ''' </summary>
    Public Function UpdateConfig(ByRef objEcrRec As cECRRec) As Boolean

        Dim bOK As Boolean = False

        If objEcrRec Is Nothing Then Return False


        If Open("Select * From " & Me.TableName, False) = True Then


            ' Makes the same first-row choice as SaveEcrRec, with the test written the other way
            ' round.
            If Not (Me.EOF) Then
                Edit()
            Else
                AddNew()
            End If

            Fields("EcrNo") = objEcrRec.EcrNo
            Fields("EcrDescription") = objEcrRec.Description
            Fields("IPAddress") = objEcrRec.IPAddress
            Fields("IsMaster") = objEcrRec.IsMaster
            Fields("Location") = objEcrRec.EcrLocation
            Fields("VLanNo") = objEcrRec.VLan
            bOK = Me.Update()

        End If

        ' Close runs whether or not Open succeeded, as in SaveEcrRec.
        Close()

        Return (bOK)

    End Function


    ''' <summary>
    ''' Rebuilds the clerk logoff list from scratch as three choices. Each ItemData holds the
    ''' eClerkLogoffAfterSale value that LoadEcrRec and SaveEcrRec carry in ClerkLogoffAfterSale. No
    ''' item is selected here.
    ''' </summary>
    Public Shared Sub InitClerkLogoff(ByRef objCombo As CustomControl.ComboBoxEx)

        Dim objComboItem As CustomControl.ComboBoxExItem


        ' The items are cleared before AddCol and the adds, so repeated calls do not stack
        ' duplicate rows.
        objCombo.Items.Clear()

        objCombo.AddCol(1, 600)

        objComboItem = New CustomControl.ComboBoxExItem
        objComboItem(1) = "Clerk Security"
        objComboItem.ItemData = cECRRec.eClerkLogoffAfterSale.eClerkSecurityControl
        objCombo.Items.Add(objComboItem)


        objComboItem = New CustomControl.ComboBoxExItem
        objComboItem(1) = "Clerk Logoff"
        objComboItem.ItemData = cECRRec.eClerkLogoffAfterSale.eClerkLogoff
        objCombo.Items.Add(objComboItem)


        objComboItem = New CustomControl.ComboBoxExItem
        objComboItem(1) = "Clerk StayDown"
        objComboItem.ItemData = cECRRec.eClerkLogoffAfterSale.eClerkStayDown
        objCombo.Items.Add(objComboItem)


    End Sub

    ''' <summary>
    ''' Builds the table plan choice list in the same shape. Its ItemData holds the
    ''' eClerkLogonLoadsTablePlan values stored in ClerkLogonLoadsTablePlan, the list is cleared
    ''' first, and nothing is selected.
    ''' </summary>
    Public Shared Sub InitClerkLogonLoadsPlan(ByRef objCombo As CustomControl.ComboBoxEx)
        Dim objComboItem As CustomControl.ComboBoxExItem


        objCombo.Items.Clear()

        objCombo.AddCol(1, 600)


        ' Each of the three lists built this way starts with a "Clerk Security" entry, and each
        ' one uses its own enum's eClerkSecurityControl member.
        objComboItem = New CustomControl.ComboBoxExItem
        objComboItem(1) = "Clerk Security"
        objComboItem.ItemData = cECRRec.eClerkLogonLoadsTablePlan.eClerkSecurityControl
        objCombo.Items.Add(objComboItem)

        objComboItem = New CustomControl.ComboBoxExItem
        objComboItem(1) = "Show Table Plan"
        objComboItem.ItemData = cECRRec.eClerkLogonLoadsTablePlan.eLoadTablePlan
        objCombo.Items.Add(objComboItem)


        objComboItem = New CustomControl.ComboBoxExItem
        objComboItem(1) = "Does Not Show Table Plan"
        objComboItem.ItemData = cECRRec.eClerkLogonLoadsTablePlan.eDontLoadTablePlan
        objCombo.Items.Add(objComboItem)


    End Sub

    ''' <summary>
    ''' Builds the compulsory tables list in the same shape. Its ItemData holds the
    ''' eCompulsoryTables values stored in CompulsoryTables, the list is cleared first, and nothing
    ''' is selected.
    ''' </summary>
    Public Shared Sub InitCompulsoryTables(ByRef objCombo As CustomControl.ComboBoxEx)
        Dim objComboItem As CustomControl.ComboBoxExItem

        objCombo.Items.Clear()
        objCombo.AddCol(1, 600)

        objComboItem = New CustomControl.ComboBoxExItem
        objComboItem(1) = "Clerk Security"
        objComboItem.ItemData = cECRRec.eCompulsoryTables.eClerkSecurityControl
        objCombo.Items.Add(objComboItem)

        objComboItem = New CustomControl.ComboBoxExItem
        objComboItem(1) = "Tables Compulsory"
        objComboItem.ItemData = cECRRec.eCompulsoryTables.eTablesCompulsory
        objCombo.Items.Add(objComboItem)

        objComboItem = New CustomControl.ComboBoxExItem
        objComboItem(1) = "Tables Not Compulsory"
        objComboItem.ItemData = cECRRec.eCompulsoryTables.eTablesNotCompulsory
        objCombo.Items.Add(objComboItem)

    End Sub

    ''' <summary>
    ''' Returns the directed broadcast address for szIP rather than a mask. It finds the network
    ''' adapter whose first IP address equals szIP, takes that adapter's first subnet mask, and ORs
    ''' each IP octet with the complement of the matching mask octet. It returns an empty string
    ''' when no adapter matches, when the adapter query fails, or when any octet cannot be parsed.
    ''' </summary>
    Private Function getSubNetMask(szIP As String) As String

        Dim colNetAdaptors As Management.ManagementObjectCollection
        Dim objNetAdaptor As Management.ManagementObject
        Dim lstrIPAddress As String()
        Dim lstrSubnets As String()
        Dim szSubNet As String
        Dim szAdaptorIP As String
        Dim szRet As String = String.Empty


        ' The whole query and calculation run under the shared lock, so concurrent callers from
        ' any instance wait for one another.
        SyncLock m_SyncLock
            Try

                Dim mClass As Management.ManagementClass

                ' Win32_NetworkAdapterConfiguration is the WMI class with one instance per network
                ' adapter, each carrying IPAddress and IPSubnet arrays.
                mClass = New Management.ManagementClass("Win32_NetworkAdapterConfiguration")


                ' A failure to enumerate adapters is caught here and turned into Nothing. That
                ' skips the search and ends with an empty result.
                Try
                    colNetAdaptors = mClass.GetInstances()
                Catch ex As Exception
                    colNetAdaptors = Nothing

                End Try

                objNetAdaptor = Nothing
                szAdaptorIP = String.Empty
                szSubNet = String.Empty

                If Not (colNetAdaptors Is Nothing) Then

                    For Each objNetAdaptor In colNetAdaptors

                        ' IPAddress can be Nothing for an adapter without an address, and those
                        ' adapters are skipped. Only the first entry is compared, so an address
                        ' listed later on a multi-address adapter is not matched.
                        lstrIPAddress = objNetAdaptor("IPAddress")

                        If Not (lstrIPAddress Is Nothing) Then
                            If lstrIPAddress(0) = szIP Then

                                ' If the matching adapter reports no subnet, the loop goes on to
                                ' later adapters instead of stopping.
                                lstrSubnets = objNetAdaptor("IPSubnet")
                                If Not (lstrSubnets Is Nothing) Then
                                    szSubNet = lstrSubnets(0)
                                    Exit For
                                End If
                            End If
                        End If

                    Next
                    colNetAdaptors.Dispose()
                End If
                mClass.Dispose()

                ' An empty szSubNet means no adapter matched, so the calculation is skipped and
                ' String.Empty is returned.
                If szSubNet <> String.Empty Then
                    Dim Ip() As String
                    Dim IpMask() As String
                    Dim calcedByte(0 To 3) As String


                    ' Both strings are split on dots and must each give at least four parts. Fewer
                    ' parts raise an index error, which the outer Catch turns into an empty
                    ' result.
                    Ip = Split(szIP, ".")
                    IpMask = Split(szSubNet, ".")
                    For Cnt1 = 0 To 3
                        calcedByte(Cnt1) = ((Convert.ToByte(Ip(Cnt1), 10) Or Not (Convert.ToByte(IpMask(Cnt1), 10)))).ToString
                    Next
                    ' Join rebuilds the dotted string from the four computed octets.
                    szRet = Join(calcedByte, ".")

                End If

            Catch ex As Exception
                ' Any failure inside the block, such as a malformed octet, yields an empty string
                ' instead of an exception reaching the caller.
                szRet = String.Empty
            End Try
        End SyncLock

        Return szRet
    End Function

    ''' <summary>
    ''' Reduces the table to a single row. It reads all IDs in ascending order, skips the first, and
    ''' deletes every later ID one at a time. For IDs 3, 7 and 9 it keeps 3 and deletes 7 and 9, and
    ''' an empty or one-row table is left as it is.
    ''' </summary>
    Public Overrides Sub CleanUpRecords(ByVal szAppPath As String)

        Dim numbers As New ArrayList()
        Dim lID As Long
        Dim i As Integer = 0

        If Open("Select * from " & TableName & " order by ID", True) Then

            Do While Not EOF
                lID = LongValue("ID")
                ' The counter i skips only the first row read, which the ORDER BY makes the row
                ' with the lowest ID.
                If i > 0 Then

                    numbers.Add(lID)
                End If
                i = i + 1
                MoveNext()
            Loop
        End If

        ' The IDs are collected first and deletion waits until after Close, so the deletes never
        ' run while the read over the same table is still open. Close also runs when Open fails,
        ' in which case the list stays empty.
        Close()

        If numbers.Count > 0 Then

            For Each lID In numbers

                ' Each DeleteALL receives a filter such as ID=7, built from a Long value read from
                ' the table itself.
                DeleteALL("ID=" & lID)
            Next
            numbers.Clear()

        End If

    End Sub


End Class
