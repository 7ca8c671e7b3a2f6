''' <summary>
''' Holds one kitchen video unit's settings in memory, filled from one recordset row by
''' InitFromDatabase. Four booleans are unpacked from the single PrinterFlags1 value by passing the
''' properties ByRef to ConvertDecimalToFlag, so their order there (MasterKV, ShowPrice,
''' AutoBackupRedirect, DisableKPRedirect) must match the bit order. Several getters return
''' fallbacks instead of raw values: Timeout reads as at least 10, IPAddress reads as empty rather
''' than Nothing, and a missing Description reads "KV " plus the number (for example "KV 2").
''' FormattedDescriptionWithNumber and ToString use the raw description field. InitBackupMethodCombo
''' lists the three eKVBackupMethod values, each stored as ItemData.
''' </summary>
Public Class cKitchenVideoRec

    Public m_lKVNo As Integer
    Private m_szDescription As String
    Private m_bShowPrice As Boolean
    Private m_bAutoBackupRedirect As Boolean
    Private m_bDisableKPRedirect As Boolean
    Public m_eBackupMethod As eKVBackupMethod
    Public m_lBackupPrinterNo As Long
    Public m_eModelNo As cKitchenVideo.eNumKVModels
    Public m_eCommsType As cKitchenVideo.eNumCommsType
    Public m_iAttachedToEcr As Integer
    Private m_szIPAddress As String
    Public m_lCommPort As Long
    Public m_lBaudRate As Long
    Private m_bMasterKV As Boolean
    Private m_iTimeout As Integer

    Public Property MasterKV() As Boolean
        Get
            Return m_bMasterKV
        End Get
        Set(ByVal value As Boolean)
            m_bMasterKV = value
        End Set
    End Property

    Public Property AutoBackupRedirect() As Boolean
        Get
            Return m_bAutoBackupRedirect
        End Get
        Set(ByVal value As Boolean)
            m_bAutoBackupRedirect = value
        End Set
    End Property

    Public Property ShowPrice() As Boolean
        Get
            Return m_bShowPrice
        End Get
        Set(ByVal value As Boolean)
            m_bShowPrice = value
        End Set
    End Property

    Public Property Timeout() As Int32
        Get
            If m_iTimeout < 10 Then
                Return 10
            Else
                Return m_iTimeout
            End If
        End Get
        Set(ByVal value As Int32)
            m_iTimeout = value
        End Set
    End Property

    Public Property IPAddress() As String
        Get
            If m_szIPAddress Is Nothing Then
                Return String.Empty
            Else
                Return m_szIPAddress
            End If
        End Get
        Set(ByVal value As String)
            m_szIPAddress = value
        End Set
    End Property

    Public Property Description() As String
        Get
            If m_szDescription Is Nothing Then
                Return "KV " & m_lKVNo
            ElseIf m_szDescription.Length > 0 Then
                Return m_szDescription
            Else
                Return "KV " & m_lKVNo
            End If
        End Get
        Set(ByVal value As String)
            m_szDescription = value
        End Set
    End Property

    Public ReadOnly Property FormattedDescriptionWithNumber() As String
        Get
            Return "(" & m_lKVNo.ToString & ") " & m_szDescription
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return m_szDescription
    End Function

    Public Property DisableKPRedirect() As Boolean
        Get
            Return m_bDisableKPRedirect
        End Get
        Set(ByVal value As Boolean)
            m_bDisableKPRedirect = value
        End Set
    End Property

    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        Dim lContrFlags1 As Long
        m_lKVNo = dbRec.LongValue("KVNo")
        m_szDescription = dbRec.StringValue("Description")
        lContrFlags1 = dbRec.LongValue("PrinterFlags1")
        cRecordset.ConvertDecimalToFlag(lContrFlags1, Me.MasterKV, Me.ShowPrice, Me.AutoBackupRedirect, Me.DisableKPRedirect)
        m_eBackupMethod = dbRec.IntValue("BackupMethod") ' cKitchenVideoRec.eKVBackupMethod
        m_lBackupPrinterNo = dbRec.LongValue("BackupPrinterNo") ' Long
        m_eModelNo = dbRec.IntValue("ModelNo") ' cKitchenVideo.eNumKVModels
        m_eCommsType = dbRec.IntValue("CommsType") ' cKitchenVideo.eNumCommsType
        m_iAttachedToEcr = dbRec.LongValue("AttachedToECR")
        m_szIPAddress = dbRec.StringValue("IPAddress")
        m_lCommPort = dbRec.LongValue("CommPort")
        m_lBaudRate = dbRec.LongValue("BaudRate")
        m_iTimeout = dbRec.IntValue("Timeout")
    End Sub

    Public Shared Sub InitBackupMethodCombo(ByRef objCombo As CustomControl.ComboBoxEx)
        Dim objItem As CustomControl.ComboBoxExItem
        objCombo.Items.Clear()
        objCombo.AddCol(1, 600)
        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "Local Receipt Printer"
        objItem.ItemData = eKVBackupMethod.eLocalReceipt
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "Other Printer"
        objItem.ItemData = eKVBackupMethod.ePrinter
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "Other KV"
        objItem.ItemData = eKVBackupMethod.eKVMonitor
        objCombo.Items.Add(objItem)
    End Sub

    Public Enum eKVBackupMethod
        eLocalReceipt = 0
        eKVMonitor = 1
        ePrinter = 2
    End Enum

End Class
