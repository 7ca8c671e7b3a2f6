''' <summary>
''' Holds one printer's configuration and persists it as a row of the PrinterNetwork table keyed by
''' PrinterNo. InitFromDatabase copies every column of a recordset row into the fields. Save writes
''' them back, inserting the row when none exists for the number. The boolean options share one
''' PrinterFlags1 column, packed and unpacked by position through cRecordset helpers, so the
''' argument order in the two calls must stay identical. The properties add guards over the raw
''' fields: empty strings in place of Nothing, a clamped timeout, and a mapping to the .NET serial
''' handshake type.
''' </summary>
Public Class cPrintersRec


    Public m_lPrinterNo As Integer
    Private m_szDescription As String = String.Empty
    Public m_eModelNo As cPrinters.eNumPrinterModels
    Public m_eCommsType As cPrinters.eNumCommsType
    Public m_iAttachedToECR As Integer     'ECR number or ASI connection number (40-55)
    Private m_szIPAddress As String = String.Empty
    Private m_szOPOSPort As String = String.Empty
    Private m_szWindowsPrinter As String = String.Empty 'used when printer is loaded directly via OPOS
    Public m_iCommPort As Integer
    Public m_iBaudRate As Integer
    Public m_eBackupMethod As cPrinters.eNumBackupMethod    'when main printer is off, how should we handle the printer output?
    Public m_iBackupPrinterNo As Integer                    'when backup method = redirect, where should printer go?
    Public m_bAutoBackupRedirect As Boolean
    Public m_bDontSendGraphicLogo As Boolean                'prevent send of graphic logo if set (usually switches to bit image mode). Big logos can cause problems.
    Private m_bNotUsed1 As Boolean
    Private m_iUSBPortNo As Integer
    Public m_iFeedLines As Integer = 0
    Public m_eCodePage As cPrinters.eCodePageOption
    Public m_eHandShakeMethod As cPrinters.eHandShake
    Public m_ePrinterType As eNumPrinterType
    Private m_bGetPrinterStatus As Boolean
    Private m_bDisableKPRedirect As Boolean                 'if kitchen printer use background printing, turn off background redirect
    ''' <summary>
    ''' Raw stored value; it is only forced into range when read through TimeOutSeconds, so Save
    ''' writes whatever was last loaded or set unless the property was read first.
    ''' </summary>
    Private m_iTimeOutSeconds As Integer = 0
    Public m_bGroupedCondimentsOnLabel As Boolean
    Public m_bPrintBarCodeOnLabel As Boolean 'the bar code is printed on the label not the printed text
    Private m_bCutAfterEachItem As Boolean
    Private m_eLabelSize As eNumLabelSize   'for label printers only   

    Public ReadOnly Property CutAfterEachItem() As Boolean
        Get
            Return m_bCutAfterEachItem
        End Get
    End Property

    Public Property USBPortNo() As Integer
        Get
            Return m_iUSBPortNo
        End Get
        Set(ByVal value As Integer)
            m_iUSBPortNo = value
        End Set
    End Property

    Public Property Description() As String
        Get
            ' The guard covers a field left at Nothing by assignment, so callers can use the
            ' string without checking; Save and ToString still read the raw field.
            If m_szDescription Is Nothing Then
                Return String.Empty
            Else
                Return m_szDescription
            End If
        End Get
        Set(ByVal value As String)
            m_szDescription = value
        End Set
    End Property

    Public Property GetPrinterStatus() As Boolean
        Get
            Return m_bGetPrinterStatus
        End Get
        Set(ByVal value As Boolean)
            m_bGetPrinterStatus = value
        End Set
    End Property

    Public Property DisableKPRedirect() As Boolean
        Get
            Return m_bDisableKPRedirect
        End Get
        Set(ByVal value As Boolean)
            m_bDisableKPRedirect = value
        End Set
    End Property

    Public Property PrinterType() As eNumPrinterType
        Get
            Return m_ePrinterType
        End Get
        Set(ByVal value As eNumPrinterType)
            m_ePrinterType = value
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

    ''' <summary>
    ''' Only TCP/IP printers are treated as not linked to an ECR. Every other comms type returns
    ''' True, including any value that has no case here.
    ''' </summary>
    Public ReadOnly Property PrinterLinksToECR() As Boolean
        Get
            Select Case m_eCommsType
                Case cPrinters.eNumCommsType.eTCPIP
                    Return False

                Case Else
                    Return True
            End Select
        End Get
    End Property

    Public Property OPOSPort() As String
        Get
            If m_szOPOSPort Is Nothing Then
                Return String.Empty
            Else
                Return m_szOPOSPort
            End If
        End Get
        Set(ByVal value As String)
            m_szOPOSPort = value
        End Set
    End Property

    Public Property WindowsPort() As String
        Get
            If m_szWindowsPrinter Is Nothing Then
                Return String.Empty
            Else
                Return m_szWindowsPrinter
            End If
        End Get
        Set(ByVal value As String)
            m_szWindowsPrinter = value
        End Set
    End Property

    Public Property LabelSize() As eNumLabelSize
        Get
            Return m_eLabelSize
        End Get
        Set(ByVal value As eNumLabelSize)
            m_eLabelSize = value
        End Set
    End Property

    'used to set how long we try and talk to a printer before giving up. Set very high at the places are too stupid to plug in the power supply for a label printer
    'and it stays off all day. Set very low for self clearing serial ports
    Public Property TimeOutSeconds() As Integer
        Get
            ' The getter clamps the stored field to 3–20 and writes the clamped value back, so
            ' reading has a side effect. For example, a loaded 0 becomes 3 and a set 45 becomes
            ' 20, and a later Save then stores the clamped figure.
            If m_iTimeOutSeconds < 3 Then m_iTimeOutSeconds = 3
            If m_iTimeOutSeconds > 20 Then m_iTimeOutSeconds = 20
            Return m_iTimeOutSeconds
        End Get
        Set(ByVal value As Integer)
            m_iTimeOutSeconds = value
        End Set
    End Property


    Public Overrides Function ToString() As String
        Return m_szDescription
    End Function

    Public ReadOnly Property FormattedDescriptionWithNumber() As String
        Get
            ' Prefixes the number in brackets, e.g. printer 4 described "Bar" gives "(4) Bar".
            Return "(" & m_lPrinterNo.ToString & ") " & m_szDescription
        End Get
    End Property

    Public ReadOnly Property PortHandShake() As System.IO.Ports.Handshake
        Get
            ' Converts the stored option to System.IO.Ports.Handshake. Any value not listed,
            ' including an unset one, falls through to None.
            Select Case m_eHandShakeMethod
                Case cPrinters.eHandShake.RequestToSend
                    Return IO.Ports.Handshake.RequestToSend
                Case cPrinters.eHandShake.RequestToSendXOnXOff
                    Return IO.Ports.Handshake.RequestToSendXOnXOff
                Case cPrinters.eHandShake.XOnXOff
                    Return IO.Ports.Handshake.XOnXOff
                Case Else
                    Return IO.Ports.Handshake.None
            End Select
        End Get
    End Property

    Public Enum eNumPrinterType
        eNone
        eReceiptPrinter
        eKitchenPrinter
    End Enum

    ''' <summary>
    ''' Stored in the LabelSize column by numeric value, so reordering or inserting members would
    ''' change the meaning of saved rows.
    ''' </summary>
    Public Enum eNumLabelSize
        eNONE
        e380mmx250mm
        e500mmx300mm
        e570mmx190mm
        e240mmx120mm
    End Enum

    ''' <summary>
    ''' Enum columns are cast with CType without a range check, so an integer with no matching
    ''' member is kept as-is and reaches the Case Else branches above.
    ''' </summary>
    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)

        m_lPrinterNo = CInt(dbRec.IntValue("PrinterNo"))
        m_szDescription = dbRec.StringValue("Description")
        m_eModelNo = CType(dbRec.IntValue("ModelNo"), cPrinters.eNumPrinterModels)
        m_eCommsType = CType(dbRec.IntValue("CommsType"), cPrinters.eNumCommsType)
        m_iAttachedToECR = CInt(dbRec.IntValue("AttachedToECR"))
        m_szIPAddress = dbRec.StringValue("IPAddress")
        m_szOPOSPort = dbRec.StringValue("OPOSPort")
        m_szWindowsPrinter = dbRec.StringValue("WindowsPort")
        m_iCommPort = CInt(dbRec.IntValue("CommPort"))
        m_iBaudRate = CInt(dbRec.IntValue("BaudRate"))
        m_eBackupMethod = CType(dbRec.IntValue("BackupMethod"), cPrinters.eNumBackupMethod)
        m_ePrinterType = CType(dbRec.IntValue("PrinterType"), eNumPrinterType)
        m_iBackupPrinterNo = dbRec.IntValue("BackupPrinterNo")

        ' The boolean fields are passed by position against the bits of PrinterFlags1. The first
        ' slot and the last seven are placeholders, and the order must match the
        ' ConvertFlagToDecimal call in Save.
        Dim iFlags1 As Long = dbRec.LongValue("PrinterFlags1")
        cRecordset.ConvertDecimalToFlag(iFlags1, False, m_bAutoBackupRedirect, m_bDontSendGraphicLogo, m_bNotUsed1,
                                        m_bGetPrinterStatus, m_bDisableKPRedirect, m_bGroupedCondimentsOnLabel, m_bPrintBarCodeOnLabel, m_bCutAfterEachItem,
                                        False, False, False, False, False, False, False)
        m_iUSBPortNo = dbRec.IntValue("USBPortNo")
        m_iFeedLines = dbRec.IntValue("FeedLines")
        m_eCodePage = CType(dbRec.IntValue("CodePageOption"), cPrinters.eCodePageOption)
        m_eHandShakeMethod = CType(dbRec.IntValue("HandShake"), cPrinters.eHandShake)
        ' Loaded unclamped; TimeOutSeconds applies the 3–20 limits on first read.
        m_iTimeOutSeconds = CInt(dbRec.IntValue("TimeOut"))
        m_eLabelSize = CType(dbRec.IntValue("LabelSize"), eNumLabelSize)
    End Sub


    ''' <summary>
    ''' Returns False without touching the database when PrinterNo is zero or negative, or when the
    ''' query fails to open, since the function result is only assigned from Update.
    ''' </summary>
    Public Function Save() As Boolean

        If m_lPrinterNo > 0 Then
            Dim dbWrite As New cPrinters
            ' The printer number is an Integer, so concatenating it into the SQL produces a plain
            ' numeric literal.
            If dbWrite.Open("Select * from PrinterNetwork Where PrinterNo=" & m_lPrinterNo, False) Then
                ' No existing row means this is a new printer. The key column is set only on
                ' insert, because an edited row already carries it.
                If dbWrite.EOF Then
                    dbWrite.AddNew()
                    dbWrite.Fields("PrinterNo") = m_lPrinterNo
                Else
                    dbWrite.Edit()
                End If

                dbWrite.Fields("Description") = m_szDescription
                dbWrite.Fields("ModelNo") = m_eModelNo
                dbWrite.Fields("CommsType") = m_eCommsType
                dbWrite.Fields("AttachedToECR") = m_iAttachedToECR
                dbWrite.Fields("IPAddress") = m_szIPAddress
                dbWrite.Fields("OPOSPort") = m_szOPOSPort
                dbWrite.Fields("WindowsPort") = m_szWindowsPrinter
                dbWrite.Fields("CommPort") = m_iCommPort
                dbWrite.Fields("BaudRate") = m_iBaudRate
                dbWrite.Fields("BackupMethod") = m_eBackupMethod
                dbWrite.Fields("PrinterType") = m_ePrinterType
                dbWrite.Fields("BackupPrinterNo") = m_iBackupPrinterNo
                ' Same positional layout as in InitFromDatabase. The fourth slot is written as
                ' False here rather than from m_bNotUsed1, so that field does not survive a save.
                dbWrite.Fields("PrinterFlags1") = cRecordset.ConvertFlagToDecimal(False, m_bAutoBackupRedirect, m_bDontSendGraphicLogo, False,
                                                                                  m_bGetPrinterStatus, m_bDisableKPRedirect, m_bGroupedCondimentsOnLabel, m_bPrintBarCodeOnLabel, m_bCutAfterEachItem, False, False, False, False, False, False, False)
                dbWrite.Fields("USBPortNo") = m_iUSBPortNo
                dbWrite.Fields("FeedLines") = m_iFeedLines
                dbWrite.Fields("CodePageOption") = m_eCodePage
                dbWrite.Fields("HandShake") = m_eHandShakeMethod
                dbWrite.Fields("TimeOut") = m_iTimeOutSeconds
                dbWrite.Fields("LabelSize") = m_eLabelSize

                Save = dbWrite.Update

            End If
            ' Close runs whether or not Open succeeded, as long as the printer number was
            ' positive.
            dbWrite.Close()

        End If

    End Function


End Class
