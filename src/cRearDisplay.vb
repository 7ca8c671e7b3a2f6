' Drives a customer-facing line display over one of four transports (serial, USB, OPOS or the
' Micros WS6 link), chosen from a device record. Init copies the record's settings and opens that
' transport. ClearRearDisplay and AddDisplayLines then build a cRearDisplayLines payload and hand
' it to a new cOutputThread, which writes either raw bytes or two text lines framed for the
' configured emulation. Calls made off the UI thread are first marshalled to the form given to the
' constructor. Output from every instance is serialised by one shared lock, and a shared counter
' makes new output be dropped once more than ten requests are in flight.
Imports CustomControl
Imports System.Threading

''' <summary>
''' Call order: construct with the app path and form, call Init to load settings and open the port,
''' then send output. ClosePort may be called at any time, and Init can be repeated because OpenPort
''' always closes first.
''' </summary>
Public Class cRearDisplay

    ''' <summary>
    ''' OpenPort creates only the field that matches m_eNumCommsMode, so the other three stay
    ''' Nothing. Output threads store references to these same objects rather than their own copies.
    ''' </summary>
    Private m_objSerialPort As cSerialPortEx = Nothing
    Private m_objOPOSPort As cOpos = Nothing
    Private m_objMicrosWS6 As cMicrosComms = Nothing
    Private m_objUSBPort As cUSB = Nothing
    ''' <summary>
    ''' Honoured only for serial output; the other transports always write on a worker thread.
    ''' </summary>
    Private m_bUseThread As Boolean = False
    ''' <summary>
    ''' Used to build the "COM" port name and, for USB, passed as the second argument to
    ''' GetDevicesList. OpenPort treats zero or less as "COM Port Not Specified".
    ''' </summary>
    Private m_lPortNum As Integer = 4
    ''' <summary>
    ''' Applied as both WriteTimeout and ReadTimeout of the serial port; Init never changes it.
    ''' </summary>
    Private m_iTimeOuts As Integer = 200
    Private m_eParity As System.IO.Ports.Parity = IO.Ports.Parity.None
    ''' <summary>
    ''' None here means "not configured": OpenPort skips assigning stop bits when the value is None,
    ''' so the port keeps its own setting.
    ''' </summary>
    Private m_eStopBits As System.IO.Ports.StopBits = IO.Ports.StopBits.None
    ''' <summary>
    ''' Zero, the default, makes OpenPort skip the DataBits assignment and keep the port's own
    ''' value.
    ''' </summary>
    Private m_iDataBits As Integer
    Private m_bDTREnable As Boolean
    Private m_bRTSEnable As Boolean
    Private m_szAppPath As String = String.Empty
    Private m_szOPOSPort As String = String.Empty
    ''' <summary>
    ''' Used only to decide and perform thread marshalling. When it is Nothing, InvokeRequired is
    ''' False and every call runs on the caller's thread.
    ''' </summary>
    Private m_objBaseForm As System.Windows.Forms.Form
    ''' <summary>
    ''' Index looked up through cUSBPortMappings.GetPort to find the USB port string used in the
    ''' device search.
    ''' </summary>
    Private m_iUSBPort As Integer
    Private m_lBaudRate As Integer = 9600
    ''' <summary>
    ''' Selects which transport OpenPort creates, IsPortOpen queries and AddDisplayLines targets.
    ''' eNONE opens nothing and leaves IsPortOpen False.
    ''' </summary>
    Private m_eNumCommsMode As EposDatabase.cExternalDevicesRec.eCommsMode
    ''' <summary>
    ''' Chooses the byte framing in ClearRearDisplay and in cOutputThread. Init fills it straight
    ''' from the record's m_lComboData1.
    ''' </summary>
    Private m_eEmulation As eNumEmulation = eNumEmulation.eEPSON

    ''' <summary>
    ''' Shared, so output from every instance and every worker thread reaches the devices one
    ''' request at a time.
    ''' </summary>
    Private Shared m_OutPutLock As New Object
    ''' <summary>
    ''' One column width for all instances together, 20 unless changed through DisplayCols.
    ''' </summary>
    Private Shared m_iCols As Integer = 20
    ''' <summary>
    ''' Counts output requests that are running or waiting on the lock. OutPutDisplay increments it
    ''' before taking the lock and decrements it afterwards, and Start sends nothing once it passes
    ''' 10.
    ''' </summary>
    Private Shared m_iCommCount As Integer = 0

    Public Shared Property DisplayCols() As Integer
        Get
            Return m_iCols
        End Get
        Set(value As Integer)
            m_iCols = value
        End Set
    End Property

    ''' <summary>
    ''' Copies every setting from the record, replacing those of any earlier Init, then reopens the
    ''' port and returns OpenPort's result; callers should check m_bError before relying on output.
    ''' m_lComboData1 is assigned directly to the emulation enum, so it must hold one of
    ''' eNumEmulation's numeric values.
    ''' </summary>
    Public Function Init(ByVal szAppPath As String, ByVal objGotRec As cExternalDevicesRec, ByVal bUseThread As Boolean) As cRearDisplay.cOpenPortResult
        m_eNumCommsMode = objGotRec.m_eCommsMode
        m_lBaudRate = objGotRec.m_iBaudRate
        m_lPortNum = objGotRec.m_iComPort
        m_szOPOSPort = objGotRec.OPOSPort
        m_eEmulation = objGotRec.m_lComboData1
        m_iUSBPort = objGotRec.m_iUSBPort
        m_bUseThread = bUseThread
        m_eParity = objGotRec.m_eParity
        m_eStopBits = objGotRec.m_eStopBits
        m_iDataBits = objGotRec.m_iDataBits
        m_bDTREnable = objGotRec.m_bDTREnable
        m_bRTSEnable = objGotRec.m_bRTSEnable
        m_szAppPath = szAppPath
        Return OpenPort()
    End Function

    ''' <summary>
    ''' Clears the display, then sends two lines, each stamped with the current time and ending in a
    ''' pound sign. This exercises the pound-sign byte remap that WriteString applies for some
    ''' emulations.
    ''' </summary>
    Public Sub Test()
        ClearRearDisplay()
        Dim objLines As New cRearDisplayLines
        objLines.AddLine1WithValue("Line 1 " & cUtilities.FormatTime(Now, True) & "£", String.Empty, 0, Decimal.Zero, False, False)
        objLines.AddLine2WithValue("Line 2 " & cUtilities.FormatTime(Now, True) & "£", String.Empty, 0, Decimal.Zero, False, False)
        AddDisplayLines(objLines)
    End Sub

    ''' <summary>
    ''' Releases every transport object that exists, not only the one for the current mode, and sets
    ''' each field to Nothing so OpenPort starts from fresh objects. Close and Dispose on the serial
    ''' port sit in separate Try blocks, so disposal is still attempted when closing throws.
    ''' </summary>
    Public Sub ClosePort()
        If Not m_objSerialPort Is Nothing Then
            Try
                If m_objSerialPort.IsOpen Then
                    m_objSerialPort.Close()
                End If
            Catch ex As Exception
            End Try
            Try
                m_objSerialPort.Dispose()
            Catch ex As Exception
            End Try
            m_objSerialPort = Nothing
        End If

        If Not m_objOPOSPort Is Nothing Then
            m_objOPOSPort.ClosePort()
            m_objOPOSPort = Nothing
        End If

        If Not m_objMicrosWS6 Is Nothing Then
            m_objMicrosWS6.Close()
            m_objMicrosWS6 = Nothing
        End If

        ' The USB object is closed only when it reports open, but the reference is dropped either
        ' way.
        If Not m_objUSBPort Is Nothing Then
            If m_objUSBPort.IsOpen Then
                Try
                    m_objUSBPort.ClosePort()
                Catch ex As Exception
                End Try
            End If
            m_objUSBPort = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Reports the state of the transport for the current mode only; an object left over from
    ''' another mode is ignored. An exception from the underlying open query is read as closed, and
    ''' eNONE always gives False.
    ''' </summary>
    Public ReadOnly Property IsPortOpen() As Boolean
        Get
            Dim bRetVal As Boolean = False
            If InvokeRequired Then
            End If
            Select Case m_eNumCommsMode
                Case cExternalDevicesRec.eCommsMode.eSerial
                    If Not m_objSerialPort Is Nothing Then
                        Try
                            bRetVal = m_objSerialPort.IsOpen
                        Catch ex As Exception
                        End Try
                    End If
                Case cExternalDevicesRec.eCommsMode.eMicrosWS6
                    If Not m_objMicrosWS6 Is Nothing Then
                        bRetVal = m_objMicrosWS6.PortOpen
                    Else
                        bRetVal = False
                    End If
                Case cExternalDevicesRec.eCommsMode.eOPOS
                    If Not m_objOPOSPort Is Nothing Then
                        Try
                            bRetVal = m_objOPOSPort.ISOpen
                        Catch ex As Exception
                        End Try
                    Else
                        bRetVal = False
                    End If
                Case cExternalDevicesRec.eCommsMode.eUSB
                    If Not m_objUSBPort Is Nothing Then
                        Try
                            bRetVal = m_objUSBPort.IsOpen
                        Catch ex As Exception
                        End Try
                    End If
            End Select
            Return bRetVal
        End Get
    End Property

    ''' <summary>
    ''' Returns the port name only while the serial port is open and an empty string otherwise,
    ''' whatever the comms mode.
    ''' </summary>
    Public ReadOnly Property SerialPortName() As String
        Get
            If InvokeRequired Then
            End If
            Dim szRetVal As String = String.Empty
            If Not m_objSerialPort Is Nothing Then
                Try
                    If m_objSerialPort.IsOpen Then
                        szRetVal = m_objSerialPort.PortName
                    End If
                Catch ex As Exception
                End Try
            End If
            Return szRetVal
        End Get
    End Property

    ''' <summary>
    ''' Off the UI thread, it re-invokes itself on the form's thread through a delegate and waits
    ''' for that call to finish; exceptions from Invoke are swallowed. On the UI thread, nothing is
    ''' sent unless the current transport is open. Each call builds a new cOutputThread that
    ''' captures the port object and emulation current at that moment.
    ''' </summary>
    Public Sub AddDisplayLines(ByVal objLines As cRearDisplayLines)
        If InvokeRequired Then
            Dim d As New DelegateAddDisplayLines(AddressOf AddDisplayLines)
            Try
                m_objBaseForm.Invoke(d, New Object() {objLines})
            Catch ex As Exception
            End Try
        Else
            If IsPortOpen Then
                Select Case m_eNumCommsMode
                    ' Serial is the only transport whose threading follows the bUseThread flag
                    ' from Init. When the flag is False, the write runs synchronously here on the
                    ' UI thread.
                    Case cExternalDevicesRec.eCommsMode.eSerial
                        Dim objOutPutThread As New cOutputThread(m_objSerialPort, objLines, m_eEmulation, m_eNumCommsMode, m_objBaseForm)
                        objOutPutThread.Start(m_bUseThread)
                    ' OPOS, Micros and USB always start a new worker thread, whatever bUseThread
                    ' was.
                    Case cExternalDevicesRec.eCommsMode.eOPOS
                        Dim objOutPutThread As New cOutputThread(m_objOPOSPort, objLines, m_eEmulation, m_eNumCommsMode, m_objBaseForm)
                        objOutPutThread.Start(True)
                    Case cExternalDevicesRec.eCommsMode.eMicrosWS6
                        Dim objOutPutThread As New cOutputThread(m_objMicrosWS6, objLines, m_eEmulation, m_eNumCommsMode, m_objBaseForm)
                        objOutPutThread.Start(True)
                    Case cExternalDevicesRec.eCommsMode.eUSB
                        Dim objOutPutThread As New cOutputThread(m_objUSBPort, objLines, m_eEmulation, m_eNumCommsMode, m_objBaseForm)
                        objOutPutThread.Start(True)
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads everything waiting on the serial port in one call. It returns Nothing when nothing is
    ''' waiting or the read throws. Outside serial mode m_objSerialPort is Nothing, so the result is
    ''' Nothing.
    ''' </summary>
    Public Function ReadBytes() As Byte()
        Dim pchRetVal() As Byte = Nothing
        If InvokeRequired Then
        End If
        If IsPortOpen Then
            Try
                If m_objSerialPort.BytesToRead > 0 Then
                    ' ReDim takes the last index, so subtracting one gives exactly BytesToRead
                    ' elements, and Read then fills the whole array.
                    ReDim pchRetVal(m_objSerialPort.BytesToRead - 1)
                    m_objSerialPort.Read(pchRetVal, 0, pchRetVal.Length)
                End If
            Catch ex As Exception
            End Try
        End If
        Return pchRetVal
    End Function

    ''' <summary>
    ''' Exposes the live serial object. It is Nothing in other modes, after a failed serial open and
    ''' after ClosePort.
    ''' </summary>
    Public ReadOnly Property SerialPortObject() As cSerialPortEx
        Get
            Return m_objSerialPort
        End Get
    End Property

    ''' <summary>
    ''' True only when a base form exists and the caller is on a different thread from the one that
    ''' created the form. Without a form, no marshalling ever happens.
    ''' </summary>
    Private ReadOnly Property InvokeRequired() As Boolean
        Get
            Dim bRetVal As Boolean
            If Not m_objBaseForm Is Nothing Then
                If m_objBaseForm.InvokeRequired Then
                    bRetVal = True
                Else
                    bRetVal = False
                End If
            Else
                bRetVal = False
            End If
            Return bRetVal
        End Get
    End Property

    ''' <summary>
    ''' Values are implicitly 0 to 13 in declaration order; eEPSON is 0 and is the field default.
    ''' Init assigns a stored integer to this type, so inserting or reordering members changes which
    ''' emulation every stored value selects. New members belong at the end.
    ''' </summary>
    Public Enum eNumEmulation
        eEPSON
        eNone
        eTECLIUST51
        ePartnerTeq
        ePos7300
        eCD5220
        eAEDEX
        eCD7220
        eStd2Line
        eIBMSurePos
        eJS925WS
        eVFD860
        eVFD880
        eESCPOSUK
    End Enum

    ''' <summary>
    ''' Builds a clear sequence for the configured emulation and sends it as a raw byte payload
    ''' through AddDisplayLines. It therefore passes through the same marshalling, open-port check,
    ''' shared lock and ten-request limit as text. It first marshals itself to the UI thread when
    ''' needed.
    ''' </summary>
    Public Sub ClearRearDisplay()
        If InvokeRequired Then
            Dim d As New DelegateClearRearDisplay(AddressOf ClearRearDisplay)
            Try
                m_objBaseForm.Invoke(d)
            Catch ex As Exception
            End Try
        Else
            ' OPOS mode ignores the emulation. The single byte 3 is a marker: cOutputThread
            ' recognises a payload of length one with value 3 and turns it into the OPOS
            ' ClearDisplay call instead of writing bytes.
            If m_eNumCommsMode = cExternalDevicesRec.eCommsMode.eOPOS Then
                Dim chCLearDisplay(0) As Byte
                chCLearDisplay(0) = 3
                Dim LinesObj As New cRearDisplayLines
                LinesObj.AddBytes(chCLearDisplay)
                AddDisplayLines(LinesObj)
            Else
                Select Case m_eEmulation
                    ' These three emulations have no clear sequence, so nothing is queued and the
                    ' call produces no output.
                    Case eNumEmulation.eNone, eNumEmulation.eAEDEX, eNumEmulation.eStd2Line
                    Case eNumEmulation.eEPSON
                        Dim chCLearDisplay(5) As Byte
                        chCLearDisplay(0) = &H1B
                        chCLearDisplay(1) = &H40 '[@]
                        chCLearDisplay(2) = &H1F
                        chCLearDisplay(3) = &H23 '[#]
                        chCLearDisplay(4) = 0
                        chCLearDisplay(5) = 0
                        Dim LinesObj As New cRearDisplayLines
                        LinesObj.AddBytes(chCLearDisplay)
                        AddDisplayLines(LinesObj)
                    ' The first six bytes are identical to the eEPSON sequence, and four more
                    ' follow in the same payload.
                    Case eNumEmulation.eESCPOSUK
                        Dim chCLearDisplay(9) As Byte
                        chCLearDisplay(0) = &H1B
                        chCLearDisplay(1) = &H40 '[@]
                        chCLearDisplay(2) = &H1F
                        chCLearDisplay(3) = &H23 '[#]
                        chCLearDisplay(4) = 0
                        chCLearDisplay(5) = 0
                        chCLearDisplay(6) = &H1B
                        chCLearDisplay(7) = &H52 '[R]
                        chCLearDisplay(8) = &H3
                        chCLearDisplay(9) = &HC
                        Dim LinesObj As New cRearDisplayLines
                        LinesObj.AddBytes(chCLearDisplay)
                        AddDisplayLines(LinesObj)
                    ' The same six bytes as eEPSON plus one trailing byte. eVFD880 below sends an
                    ' identical sequence.
                    Case eNumEmulation.eVFD860
                        Dim chCLearDisplay(6) As Byte
                        chCLearDisplay(0) = &H1B
                        chCLearDisplay(1) = &H40 '[@]
                        chCLearDisplay(2) = &H1F
                        chCLearDisplay(3) = &H23 '[#]
                        chCLearDisplay(4) = 0
                        chCLearDisplay(5) = 0
                        chCLearDisplay(6) = &HC
                        Dim LinesObj As New cRearDisplayLines
                        LinesObj.AddBytes(chCLearDisplay)
                        AddDisplayLines(LinesObj)
                    Case eNumEmulation.eVFD880
                        Dim chCLearDisplay(6) As Byte
                        chCLearDisplay(0) = &H1B
                        chCLearDisplay(1) = &H40 '[@]
                        chCLearDisplay(2) = &H1F
                        chCLearDisplay(3) = &H23 '[#]
                        chCLearDisplay(4) = 0
                        chCLearDisplay(5) = 0
                        chCLearDisplay(6) = &HC
                        Dim LinesObj As New cRearDisplayLines
                        LinesObj.AddBytes(chCLearDisplay)
                        AddDisplayLines(LinesObj)
                    ' eCD7220 below sends exactly these eight bytes as well.
                    Case eNumEmulation.ePartnerTeq
                        Dim chCLearDisplay(7) As Byte
                        chCLearDisplay(0) = &HC
                        chCLearDisplay(1) = &H1B
                        chCLearDisplay(2) = &H3D
                        chCLearDisplay(3) = 50 '2
                        chCLearDisplay(4) = 32
                        chCLearDisplay(5) = &HD
                        chCLearDisplay(6) = 32
                        chCLearDisplay(7) = &HD
                        Dim LinesObj As New cRearDisplayLines
                        LinesObj.AddBytes(chCLearDisplay)
                        AddDisplayLines(LinesObj)
                    ' eCD5220 below sends the same single byte.
                    Case eNumEmulation.ePos7300
                        Dim chCLearDisplay(0) As Byte
                        chCLearDisplay(0) = &HC
                        Dim LinesObj As New cRearDisplayLines
                        LinesObj.AddBytes(chCLearDisplay)
                        AddDisplayLines(LinesObj)
                    Case eNumEmulation.eCD5220
                        Dim chCLearDisplay(0) As Byte
                        chCLearDisplay(0) = &HC
                        Dim LinesObj As New cRearDisplayLines
                        LinesObj.AddBytes(chCLearDisplay)
                        AddDisplayLines(LinesObj)
                    Case eNumEmulation.eCD7220
                        Dim chCLearDisplay(7) As Byte
                        chCLearDisplay(0) = &HC
                        chCLearDisplay(1) = &H1B
                        chCLearDisplay(2) = &H3D
                        chCLearDisplay(3) = 50 '2
                        chCLearDisplay(4) = 32
                        chCLearDisplay(5) = &HD
                        chCLearDisplay(6) = 32
                        chCLearDisplay(7) = &HD
                        Dim LinesObj As New cRearDisplayLines
                        LinesObj.AddBytes(chCLearDisplay)
                        AddDisplayLines(LinesObj)
                    Case eNumEmulation.eIBMSurePos
                        Dim pchClearDisplay(6) As Byte
                        pchClearDisplay(0) = &H1F
                        pchClearDisplay(1) = 0
                        pchClearDisplay(2) = 1
                        pchClearDisplay(3) = &H11
                        pchClearDisplay(4) = 20
                        pchClearDisplay(5) = &H10
                        pchClearDisplay(6) = 0
                        Dim LinesObj As New cRearDisplayLines
                        LinesObj.AddBytes(pchClearDisplay)
                        AddDisplayLines(LinesObj)
                    Case eNumEmulation.eJS925WS
                        Dim chCLearDisplay(2) As Byte
                        chCLearDisplay(0) = &H1F
                        chCLearDisplay(1) = &H49
                        chCLearDisplay(2) = &HC
                        Dim LinesObj As New cRearDisplayLines
                        LinesObj.AddBytes(chCLearDisplay)
                        AddDisplayLines(LinesObj)
                    ' Nineteen bytes in a single payload, made of three groups that each start
                    ' with &H1B and are written in one call.
                    Case eNumEmulation.eTECLIUST51
                        Dim chCLearDisplay(18) As Byte
                        chCLearDisplay(0) = &H1B
                        chCLearDisplay(1) = &H52
                        chCLearDisplay(2) = 0 'Country
                        chCLearDisplay(3) = &H1B
                        chCLearDisplay(4) = &H5C
                        chCLearDisplay(5) = 63
                        chCLearDisplay(6) = 76
                        chCLearDisplay(7) = 68
                        chCLearDisplay(8) = 53 'CLS
                        chCLearDisplay(9) = &H1B
                        chCLearDisplay(10) = &H5C
                        chCLearDisplay(11) = 63
                        chCLearDisplay(12) = 76
                        chCLearDisplay(13) = 84
                        chCLearDisplay(14) = 48 'time
                        chCLearDisplay(15) = 48
                        chCLearDisplay(16) = 48
                        chCLearDisplay(17) = 48
                        chCLearDisplay(18) = 48
                        Dim LinesObj As New cRearDisplayLines
                        LinesObj.AddBytes(chCLearDisplay)
                        AddDisplayLines(LinesObj)
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills the emulation picker with one display name per emulation and stores the enum as each
    ''' item's value. The list order differs from the enum's numeric order, so code must read the
    ''' item value, never the list index. Items are cleared first, so the call can be repeated on
    ''' the same combo.
    ''' </summary>
    Public Shared Sub initDisplayTypeCombo(ByRef objCombo As CustomControl.ComboBoxEx)
        objCombo.Items.Clear()
        objCombo.AddCol(1, 400)
        Dim Item As New ComboBoxExItem("None", cRearDisplay.eNumEmulation.eNone)
        objCombo.Items.Add(Item)
        Item = New ComboBoxExItem("Epson", cRearDisplay.eNumEmulation.eEPSON)
        objCombo.Items.Add(Item)
        Item = New ComboBoxExItem("TEC LIUST-51", cRearDisplay.eNumEmulation.eTECLIUST51)
        objCombo.Items.Add(Item)
        Item = New ComboBoxExItem("PartnerTech", cRearDisplay.eNumEmulation.ePartnerTeq)
        objCombo.Items.Add(Item)
        Item = New ComboBoxExItem("POS7300", cRearDisplay.eNumEmulation.ePos7300)
        objCombo.Items.Add(Item)
        Item = New ComboBoxExItem("CD5220", cRearDisplay.eNumEmulation.eCD5220)
        objCombo.Items.Add(Item)
        Item = New ComboBoxExItem("CD7220", cRearDisplay.eNumEmulation.eCD7220)
        objCombo.Items.Add(Item)
        Item = New ComboBoxExItem("AEDEX", cRearDisplay.eNumEmulation.eAEDEX)
        objCombo.Items.Add(Item)
        Item = New ComboBoxExItem("IBM SurePos", cRearDisplay.eNumEmulation.eIBMSurePos)
        objCombo.Items.Add(Item)
        Item = New ComboBoxExItem("Std 2x20 Line", cRearDisplay.eNumEmulation.eStd2Line)
        objCombo.Items.Add(Item)
        Item = New ComboBoxExItem("Panasonic JS925WS", cRearDisplay.eNumEmulation.eJS925WS)
        objCombo.Items.Add(Item)
        Item = New ComboBoxExItem("VFD-860", cRearDisplay.eNumEmulation.eVFD860)
        objCombo.Items.Add(Item)
        Item = New ComboBoxExItem("VFD-880", cRearDisplay.eNumEmulation.eVFD880)
        objCombo.Items.Add(Item)
        Item = New ComboBoxExItem("ESC/POS UK", cRearDisplay.eNumEmulation.eESCPOSUK)
        objCombo.Items.Add(Item)
    End Sub

    ''' <summary>
    ''' Stores only the path and the form; no port is opened until Init. The form given here decides
    ''' which thread all output is marshalled to.
    ''' </summary>
    Public Sub New(ByVal szAppPath As String, ByVal objBaseForm As System.Windows.Forms.Form)
        MyBase.New()
        m_objBaseForm = objBaseForm
        m_szAppPath = szAppPath
    End Sub

    ''' <summary>
    ''' Closes any existing transport first, which sets every field to Nothing, so each Is Nothing
    ''' check below always creates a new object. The result defaults to no error, so eNONE reports
    ''' success without opening anything. Any mode that reports an error is closed again before
    ''' returning.
    ''' </summary>
    Private Function OpenPort() As cRearDisplay.cOpenPortResult
        Dim objResult As New cOpenPortResult
        If Not m_objBaseForm Is Nothing Then
            If m_objBaseForm.InvokeRequired Then
            End If
        End If
        ClosePort()
        Select Case m_eNumCommsMode
            Case cExternalDevicesRec.eCommsMode.eSerial
                If m_objSerialPort Is Nothing Then
                    m_objSerialPort = New cSerialPortEx("cRearDisplay.OpenPort", m_szAppPath)
                End If
                If Not m_objSerialPort Is Nothing Then
                    ' Each property is set in its own Try, so one rejected value does not stop the
                    ' rest. A rejected setting keeps the port's previous value and may only show
                    ' up later as an Open failure.
                    If m_lPortNum > 0 Then
                        If m_lBaudRate > 0 Then
                            Try
                                m_objSerialPort.BaudRate = m_lBaudRate
                            Catch ex As Exception
                            End Try
                            Try
                                ' Example: m_lPortNum 4 gives the port name "COM4".
                                m_objSerialPort.PortName = "COM" & m_lPortNum
                            Catch ex As Exception
                            End Try
                            Try
                                m_objSerialPort.WriteTimeout = m_iTimeOuts
                            Catch ex As Exception
                            End Try
                            Try
                                m_objSerialPort.ReadTimeout = m_iTimeOuts
                            Catch ex As Exception
                            End Try
                            Try
                                m_objSerialPort.Parity = m_eParity
                            Catch ex As Exception
                            End Try
                            If m_iDataBits > 0 Then
                                Try
                                    m_objSerialPort.DataBits = m_iDataBits
                                Catch ex As Exception
                                End Try
                            End If
                            If m_eStopBits <> System.IO.Ports.StopBits.None Then
                                Try
                                    m_objSerialPort.StopBits = m_eStopBits
                                Catch ex As Exception
                                End Try
                            End If
                            Try
                                m_objSerialPort.DtrEnable = m_bDTREnable
                            Catch ex As Exception
                            End Try
                            Try
                                m_objSerialPort.RtsEnable = m_bRTSEnable
                            Catch ex As Exception
                            End Try
                            Try
                                m_objSerialPort.Open()
                                objResult.m_bError = False
                            Catch ex As Exception
                                objResult.m_bError = True
                                objResult.m_szError = "Failed To Open COM" & m_lPortNum & " " & ex.Message
                            End Try
                        Else
                            objResult.m_bError = True
                            objResult.m_szError = "Baud Rate Not Specified"
                        End If
                    Else
                        objResult.m_bError = True
                        objResult.m_szError = "COM Port Not Specified"
                    End If
                    ' This final check overrides the flags set above: an open port always reports
                    ' success, and a closed one reports an error while keeping any message already
                    ' set. For port number 0 the message stays "COM Port Not Specified" and the
                    ' error stands.
                    Try
                        If m_objSerialPort.IsOpen Then
                            objResult.m_bError = False
                        Else
                            objResult.m_bError = True
                        End If
                    Catch ex As Exception
                    End Try
                Else
                    objResult.m_bError = True
                End If
            ' m_lPortNum is reused as a filter in the USB device search. The mapped port string
            ' must be non-empty, otherwise no search is made and the open fails. Devices are tried
            ' in list order, and the first one that opens is kept.
            Case cExternalDevicesRec.eCommsMode.eUSB
                If m_objUSBPort Is Nothing Then
                    m_objUSBPort = New cUSB(String.Empty)
                End If
                If Not m_objUSBPort Is Nothing Then
                    Dim cWanted As Collection = Nothing
                    Dim objPortMap As cUSBPortMappingsRec = cUSBPortMappings.GetPort(m_iUSBPort)
                    If objPortMap.USBPort.Length > 0 Then
                        cWanted = m_objUSBPort.GetDevicesList(objPortMap.USBPort, m_lPortNum, cUSB.cDeviceInfo.eNumDeviceType.eRearDisplay)
                    End If
                    If Not cWanted Is Nothing Then
                        For Each D As cUSB.cDeviceInfo In cWanted
                            If m_objUSBPort.Open(D) Then
                                Exit For
                            End If
                        Next
                        If m_objUSBPort.IsOpen Then
                            objResult.m_bError = False
                        Else
                            objResult.m_bError = True
                            objResult.m_szError = "Failed To Open USB Port"
                        End If
                    Else
                        objResult.m_bError = True
                        objResult.m_szError = "Failed To Open USB Port"
                    End If
                End If
            ' The OPOS service is opened as a line display under the port name stored in the
            ' record. Its OK flag and error message are copied into the result.
            Case cExternalDevicesRec.eCommsMode.eOPOS
                If m_objOPOSPort Is Nothing Then
                    m_objOPOSPort = New cOpos
                End If
                If Not m_objOPOSPort Is Nothing Then
                    Dim objOposResult As cOpos.cOPOSResult = m_objOPOSPort.OpenPort(m_szAppPath, cOpos.cOposDevice.eOposDeviceType.eLineDisplay, m_szOPOSPort)
                    If objOposResult.m_bOK Then
                        objResult.m_bError = False
                    Else
                        objResult.m_bError = True
                        objResult.m_szError = objOposResult.m_szError
                    End If
                End If
            ' The Micros link is opened from the app path alone; none of the serial or USB
            ' settings are used.
            Case cExternalDevicesRec.eCommsMode.eMicrosWS6
                If m_objMicrosWS6 Is Nothing Then
                    m_objMicrosWS6 = New cMicrosComms
                End If
                If Not m_objMicrosWS6 Is Nothing Then
                    Dim objMicorsRes As cMicrosComms.cOpenResult = m_objMicrosWS6.Open(m_szAppPath, False)
                    If objMicorsRes.m_bError = False Then
                        objResult.m_bError = False
                    Else
                        objResult.m_bError = True
                        objResult.m_szError = objMicorsRes.m_szError
                    End If
                End If
            ' eNONE leaves the default result: no error and an empty message.
            Case cExternalDevicesRec.eCommsMode.eNONE
            Case Else
                objResult.m_bError = True
                objResult.m_szError = "Not Supported"
        End Select
        ' Releases objects created for a failed open, so IsPortOpen stays False and
        ' AddDisplayLines sends nothing.
        If objResult.m_bError Then
            ClosePort()
        End If
        Return objResult
    End Function

    ''' <summary>
    ''' Carries one output request: the payload, the emulation, the comms mode and the port object
    ''' it was created with. Start runs OutPutDisplay either inline or on a new thread. The port
    ''' objects are shared with the owning cRearDisplay and are never disposed here.
    ''' </summary>
    Private Class cOutputThread
        Private m_objData As cRearDisplayLines
        Private m_objSerialPort As cSerialPortEx = Nothing
        Private m_objMicrosPort As cMicrosComms = Nothing
        Private m_objOposPort As cOpos
        Private m_eEmulation As eNumEmulation
        Private m_eCommsMode As cExternalDevicesRec.eCommsMode
        Private m_objBaseForm As System.Windows.Forms.Form
        Private m_bOnThread As Boolean
        Private m_objUSBPort As cUSB

        ''' <summary>
        ''' Performs the same mode-by-mode check as the outer IsPortOpen, against the reference
        ''' captured at construction. Only the field filled by the chosen constructor is
        ''' non-Nothing.
        ''' </summary>
        Public ReadOnly Property IsPortOpen() As Boolean
            Get
                Dim bRetVal As Boolean = False
                Select Case m_eCommsMode
                    Case cExternalDevicesRec.eCommsMode.eSerial
                        If Not m_objSerialPort Is Nothing Then
                            Try
                                bRetVal = m_objSerialPort.IsOpen
                            Catch ex As Exception
                            End Try
                        End If
                    Case cExternalDevicesRec.eCommsMode.eMicrosWS6
                        If Not m_objMicrosPort Is Nothing Then
                            Try
                                bRetVal = m_objMicrosPort.PortOpen
                            Catch ex As Exception
                            End Try
                        Else
                            bRetVal = False
                        End If
                    Case cExternalDevicesRec.eCommsMode.eOPOS
                        If Not m_objOposPort Is Nothing Then
                            Try
                                bRetVal = m_objOposPort.ISOpen
                            Catch ex As Exception
                            End Try
                        End If
                    Case cExternalDevicesRec.eCommsMode.eUSB
                        If Not m_objUSBPort Is Nothing Then
                            Try
                                bRetVal = m_objUSBPort.IsOpen
                            Catch ex As Exception
                            End Try
                        End If
                End Select
                Return bRetVal
            End Get
        End Property

        ''' <summary>
        ''' Encodes the text with the e858 format, applies an emulation-specific byte remap, then
        ''' sends it on the current transport. It returns True only when the transport reports
        ''' success. Empty text, a closed port and the Micros mode, which has no case here, all
        ''' return False with nothing sent.
        ''' </summary>
        Private Function WriteString(ByVal szData As String, ByVal iLineNo As Integer) As Boolean
            Dim bOK As Boolean = False
            If Not m_objBaseForm Is Nothing Then
                If m_objBaseForm.InvokeRequired Then
                End If
            End If
            If szData.Length > 0 Then
                Dim pchData() As Byte = cUtilities.ConvertStringToByteArray(szData, cUtilities.EncodingFormat.e858)
                Select Case m_eEmulation
                    Case eNumEmulation.eJS925WS
                        ' The remap runs only when the text contains a pound sign. It then
                        ' rewrites every byte of value 156 in the encoded data to 248 and leaves
                        ' all other bytes untouched.
                        If szData.IndexOf("£") > -1 Then
                            For I As Integer = 0 To pchData.Length - 1
                                If pchData(I) = 156 Then
                                    pchData(I) = 248
                                End If
                            Next
                        End If
                    ' Uses the same pound-sign gate, but each byte of value 156 becomes 35.
                    Case cRearDisplay.eNumEmulation.eESCPOSUK
                        If szData.IndexOf("£") > -1 Then
                            For I As Integer = 0 To pchData.Length - 1
                                If pchData(I) = 156 Then
                                    pchData(I) = 35
                                End If
                            Next
                        End If
                End Select
                If IsPortOpen Then
                    Select Case m_eCommsMode
                        Case cExternalDevicesRec.eCommsMode.eSerial
                            Try
                                m_objSerialPort.Write(pchData, 0, pchData.Length)
                                bOK = True
                            Catch ex As Exception
                                bOK = False
                            End Try
                        Case cExternalDevicesRec.eCommsMode.eUSB
                            bOK = False
                            ' The first assignment is immediately overwritten by the write result.
                            ' On failure Reopen is called but the data is not resent, so the
                            ' method returns False. On success the device is flushed.
                            bOK = m_objUSBPort.Write(pchData, 0, pchData.Length)
                            If bOK = False Then
                                m_objUSBPort.Reopen()
                            Else
                                m_objUSBPort.Flush()
                            End If
                        ' OPOS receives the original string rather than the encoded bytes, so the
                        ' remaps above do not apply. The line number becomes the row and text
                        ' starts at column 1. A one-byte payload equal to 3 is treated as the
                        ' clear marker instead.
                        Case cExternalDevicesRec.eCommsMode.eOPOS
                            Dim bClearDisplay As Boolean = False
                            If pchData.Length = 1 Then
                                If pchData(0) = 3 Then
                                    bClearDisplay = True
                                End If
                            End If
                            If bClearDisplay Then
                                bOK = m_objOposPort.ClearDisplay
                            Else
                                bOK = m_objOposPort.DisplayTextAt(iLineNo, 1, szData)
                            End If
                    End Select
                End If
            End If
            Return bOK
        End Function

        ''' <summary>
        ''' Runs one request under the shared lock. A payload carrying bytes is written as given;
        ''' otherwise Line1 and Line2 are framed for the emulation and written through WriteString.
        ''' Every exception inside the lock is swallowed, so a failing device does not escape the
        ''' worker thread, and the counter is decremented after the lock is released.
        ''' </summary>
        Private Sub OutPutDisplay()
            ' Incremented before the lock is taken, so requests still waiting on it count towards
            ' the limit of ten checked in Start.
            m_iCommCount += 1
            SyncLock m_OutPutLock
                Try
                    ' A payload with bytes is sent as bytes and its text lines are ignored, except
                    ' on the Micros link.
                    If Not m_objData.GetBytes Is Nothing Then
                        If IsPortOpen Then
                            Select Case m_eCommsMode
                                Case cExternalDevicesRec.eCommsMode.eSerial
                                    Try
                                        ' A failed serial write closes the shared port. Every
                                        ' later IsPortOpen check then returns False until Init
                                        ' reopens it.
                                        m_objSerialPort.Write(m_objData.GetBytes, 0, m_objData.GetBytes.Length)
                                    Catch ex As Exception
                                        ClosePort()
                                    End Try
                                ' For OPOS, only the clear marker is acted on; any other byte
                                ' payload is ignored.
                                Case cExternalDevicesRec.eCommsMode.eOPOS
                                    Dim bClearDisplay As Boolean = False
                                    If m_objData.GetBytes.Length = 1 Then
                                        If m_objData.GetBytes(0) = 3 Then
                                            bClearDisplay = True
                                        End If
                                    End If
                                    If bClearDisplay Then
                                        m_objOposPort.ClearDisplay()
                                    End If
                                ' Unlike WriteString, a failed USB write here is not followed by
                                ' Reopen, and Flush runs regardless of the result.
                                Case cExternalDevicesRec.eCommsMode.eUSB
                                    m_objUSBPort.Write(m_objData.GetBytes, 0, m_objData.GetBytes.Length)
                                    m_objUSBPort.Flush()
                                ' The Micros link ignores the bytes and sends the two text lines
                                ' with 20 as the third argument, the same call the text branch
                                ' makes.
                                Case cExternalDevicesRec.eCommsMode.eMicrosWS6
                                    If Not m_objMicrosPort Is Nothing Then
                                        m_objMicrosPort.SendToDisplay(m_objData.Line1, m_objData.Line2, 20)
                                    End If
                            End Select
                        End If
                    Else
                        ' The text branch does not check IsPortOpen itself. WriteString checks it
                        ' for each line, while the Micros call runs without any open check.
                        Select Case m_eCommsMode
                            Case cExternalDevicesRec.eCommsMode.eMicrosWS6
                                If Not m_objMicrosPort Is Nothing Then
                                    m_objMicrosPort.SendToDisplay(m_objData.Line1, m_objData.Line2, 20)
                                End If
                            Case Else
                                ' Concatenating with "" turns a Nothing line into an empty string,
                                ' which WriteString then skips because of its length check.
                                Select Case m_eEmulation
                                    Case eNumEmulation.eEPSON
                                        WriteString("" & m_objData.Line1, 1)
                                        WriteString("" & m_objData.Line2, 2)
                                    Case eNumEmulation.eESCPOSUK
                                        WriteString("" & m_objData.Line1, 1)
                                        WriteString("" & m_objData.Line2, 2)
                                    Case eNumEmulation.eVFD860
                                        WriteString("" & m_objData.Line1, 1)
                                        WriteString("" & m_objData.Line2, 2)
                                    Case eNumEmulation.eVFD880
                                        WriteString("" & m_objData.Line1, 1)
                                        WriteString("" & m_objData.Line2, 2)
                                    Case eNumEmulation.eTECLIUST51
                                        ' Example: Line1 "ABC" goes out in one write as Chr(27),
                                        ' "[1;1H", Chr(27), "[0m", then "ABC".
                                        WriteString(Chr(27) & "[1;1H" & Chr(27) & "[0m" & m_objData.Line1, 1)
                                        WriteString(Chr(27) & "[2;1H" & Chr(27) & "[0m" & m_objData.Line2, 2)
                                    Case eNumEmulation.ePartnerTeq
                                        ' Three writes: first a framing string on its own, then
                                        ' each line followed by a carriage return.
                                        WriteString(Chr(12) & Chr(27) & "=2", 1)
                                        WriteString(m_objData.Line1 & vbCr, 1)
                                        WriteString(m_objData.Line2 & vbCr, 2)
                                    Case eNumEmulation.ePos7300
                                        WriteString(Chr(27) & "FA" & m_objData.Line1 & vbCr, 1)
                                        WriteString(Chr(27) & "FB" & m_objData.Line2 & vbCr, 2)
                                    Case eNumEmulation.eCD5220
                                        WriteString(Chr(27) & "QA" & m_objData.Line1 & vbCr, 1)
                                        WriteString(Chr(27) & "QB" & m_objData.Line2 & vbCr, 2)
                                    Case eNumEmulation.eCD7220
                                        WriteString(Chr(12) & Chr(27) & "=2" & m_objData.Line1 & vbCr & m_objData.Line2 & vbCr, 1)
                                    Case eNumEmulation.eAEDEX
                                        WriteString("!#1" & m_objData.Line1 & vbCr, 1)
                                        WriteString("!#2" & m_objData.Line2 & vbCr, 2)
                                    Case eNumEmulation.eIBMSurePos
                                        WriteString(Chr(16) & Chr(0) & m_objData.Line1, 1)
                                        WriteString(m_objData.Line2, 2)
                                    Case eNumEmulation.eStd2Line
                                        WriteString(m_objData.Line1, 1)
                                        WriteString(m_objData.Line2, 2)
                                    Case eNumEmulation.eJS925WS
                                        If m_eCommsMode = cExternalDevicesRec.eCommsMode.eOPOS Then 'OPOS
                                            WriteString(m_objData.Line1, 1)
                                            WriteString(m_objData.Line2, 2)
                                        Else
                                            WriteString(Chr(27) & Chr(0) & m_objData.Line1, 1)
                                            WriteString(Chr(27) & Chr(20) & m_objData.Line2, 2)
                                        End If
                                    ' Covers emulations with no case above, such as eNone, by
                                    ' writing both lines without any prefix.
                                    Case Else
                                        WriteString(m_objData.Line1, 1)
                                        WriteString(m_objData.Line2, 2)
                                End Select
                        End Select
                    End If
                Catch ex As System.Exception
                End Try
            End SyncLock
            m_iCommCount -= 1
        End Sub

        ''' <summary>
        ''' Closes the shared serial, OPOS and USB objects but neither disposes nor releases them,
        ''' so the owning cRearDisplay keeps its references and sees them as closed. The Micros link
        ''' is not touched. Each close runs only when the object reports open.
        ''' </summary>
        Private Sub ClosePort()
            Try
                If Not m_objSerialPort Is Nothing Then
                    If m_objSerialPort.IsOpen Then
                        m_objSerialPort.Close()
                    End If
                End If
            Catch ex As System.Exception
            End Try
            If Not m_objOposPort Is Nothing Then
                If m_objOposPort.ISOpen Then
                    m_objOposPort.ClosePort()
                End If
            End If
            If Not m_objUSBPort Is Nothing Then
                If m_objUSBPort.IsOpen Then
                    m_objUSBPort.ClosePort()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Drops the request silently when more than ten requests are already counted. With
        ''' bOnThread, each request gets its own thread, and all of those threads wait on the shared
        ''' lock.
        ''' </summary>
        Public Sub Start(ByVal bOnThread As Boolean)
            m_bOnThread = bOnThread
            If m_iCommCount <= 10 Then
                If bOnThread Then
                    Dim pThread As New Threading.Thread(AddressOf OutPutDisplay)
                    Try
                        pThread.Start()
                        ' Any exception from starting or naming the thread is swallowed, and the
                        ' request is then simply not sent.
                        pThread.Name = "OutPutDisplay"
                    Catch ex As System.Exception
                    End Try
                Else
                    ' The inline run happens on the caller's thread, which after AddDisplayLines'
                    ' marshalling is the UI thread. That thread is blocked while it waits for the
                    ' shared lock.
                    OutPutDisplay()
                End If
            Else
            End If
        End Sub

        ''' <summary>
        ''' The four constructors differ only in which transport field they fill, and the rest stay
        ''' Nothing. IsPortOpen picks the field by the comms mode passed in, so the mode and the
        ''' constructor must agree.
        ''' </summary>
        Public Sub New(ByRef objSerialPort As cSerialPortEx, ByVal objData As cRearDisplayLines, ByVal eEmulation As eNumEmulation, ByVal eCommsMode As cExternalDevicesRec.eCommsMode, ByRef objBaseForm As System.Windows.Forms.Form)
            MyBase.New()
            m_objData = objData
            m_objSerialPort = objSerialPort
            m_eEmulation = eEmulation
            m_eCommsMode = eCommsMode
            m_objBaseForm = objBaseForm
        End Sub

        Public Sub New(ByRef objMicrosPort As cMicrosComms, ByVal objData As cRearDisplayLines, ByVal eEmulation As eNumEmulation, ByVal eCommsMode As cExternalDevicesRec.eCommsMode, ByRef objBaseForm As System.Windows.Forms.Form)
            MyBase.New()
            m_objData = objData
            m_objMicrosPort = objMicrosPort
            m_eEmulation = eEmulation
            m_eCommsMode = eCommsMode
            m_objBaseForm = objBaseForm
        End Sub

        Public Sub New(ByRef objPort As cUSB, ByVal objData As cRearDisplayLines, ByVal eEmulation As eNumEmulation, ByVal eCommsMode As cExternalDevicesRec.eCommsMode, ByRef objBaseForm As System.Windows.Forms.Form)
            MyBase.New()
            m_objData = objData
            m_objUSBPort = objPort
            m_eEmulation = eEmulation
            m_eCommsMode = eCommsMode
            m_objBaseForm = objBaseForm
        End Sub

        Public Sub New(ByRef objPort As cOpos, ByVal objData As cRearDisplayLines, ByVal eEmulation As eNumEmulation, ByVal eCommsMode As cExternalDevicesRec.eCommsMode, ByRef objBaseForm As System.Windows.Forms.Form)
            MyBase.New()
            m_objData = objData
            m_objOposPort = objPort
            m_eEmulation = eEmulation
            m_eCommsMode = eCommsMode
            m_objBaseForm = objBaseForm
        End Sub
    End Class

    ''' <summary>
    ''' Outcome of OpenPort. m_bError defaults to False and m_szError to empty, so a result that was
    ''' never touched reads as success.
    ''' </summary>
    Public Class cOpenPortResult
        Public m_bError As Boolean
        Public m_szError As String = String.Empty
    End Class

    ''' <summary>
    ''' The signatures match AddDisplayLines and ClearRearDisplay, so each method can re-invoke
    ''' itself on the form's thread.
    ''' </summary>
    Private Delegate Sub DelegateAddDisplayLines(ByVal objLines As cRearDisplayLines)
    Private Delegate Sub DelegateClearRearDisplay()

End Class
