' Drives OLE for Retail point-of-sale devices (POS printers, cash drawers, line displays, magnetic
' stripe readers and scanners) through late-bound COM control objects. cOpos is the outer facade:
' OpenPort stamps the device type on its single cOposDevice and then calls Open. Open tries each
' ProgID from GetCCODescriptions, opens, claims and enables the first that works, and records the
' device name in a shared table so a second instance in the process cannot open it. Later calls
' are gated on the stored type and leave a result code and any exception message on the
' cOposDevice, which the facade turns into Booleans or result objects with text from
' OPOSErrorDesc. Close undoes the open in reverse and frees the name, and FillCombo lists
' configured device names from the registry.
Imports CustomControl
Public Class cOpos
#Region "Constants"
    ''' <summary>
    ''' Every wrapper treats 0 as the only success value. -1 is the local failure code, set before
    ''' each call and after any caught exception, and it is not one of the OPOS_E_ codes.
    ''' </summary>
    Private Const OPOS_SUCCESS As Integer = 0
    Private Const OPOS_ERROR As Integer = -1

    ''' <summary>
    ''' Base for the OPOS_E_ codes below, which therefore run from 101 to 115. For example
    ''' OPOS_E_FAILURE is 100 + 11 = 111, which OPOSErrorDesc turns into "OPOS FAILURE".
    ''' </summary>
    Private Const OPOSERR As Integer = 100
    Private Const OPOSERREXT As Integer = 200

    Private Const OPOS_E_CLOSED As Integer = (OPOSERR + 1)           'Operation attempted when device handle is closed
    Private Const OPOS_E_CLAIMED As Integer = (OPOSERR + 2)          'Operation attempted that requires claimed device
    Private Const OPOS_E_NOTCLAIMED As Integer = (OPOSERR + 3)          'Operation requires exclusive access to device
    Private Const OPOS_E_NOSERVICE As Integer = (OPOSERR + 4)           'Device service for device has not been installed
    Private Const OPOS_E_DISABLED As Integer = (OPOSERR + 5)            'Operation attempted when DeviceEnabled = FALSE 
    Private Const OPOS_E_ILLEGAL As Integer = (OPOSERR + 6)             'Illegal operation attempted
    Private Const OPOS_E_NOHARDWARE As Integer = (OPOSERR + 7)          'Physical device is not currently installed
    Private Const OPOS_E_OFFLINE As Integer = (OPOSERR + 8)             'Physical device is not online
    Private Const OPOS_E_NOEXIST As Integer = (OPOSERR + 9)             'Parameter specifies nonexistent item, etc.
    Private Const OPOS_E_EXISTS As Integer = (OPOSERR + 10)             'Attempt to open or create an existing item
    Private Const OPOS_E_FAILURE As Integer = (OPOSERR + 11)            'General failure (unable to complete command)
    Private Const OPOS_E_TIMEOUT As Integer = (OPOSERR + 12)            'Function timed out before completion
    Private Const OPOS_E_BUSY As Integer = (OPOSERR + 13)               'Device service is busy; retry operation later
    Private Const OPOS_E_EXTENDED As Integer = (OPOSERR + 14)           'Error Number found in Property OposException.ErrorCodeExtended
    Private Const OPOS_E_DEPRECATED As Integer = (OPOSERR + 15)
#Region "Barcode Alignment"
    ''' <summary>
    ''' Only PTR_BM_ASIS and PTR_BM_CENTER are passed anywhere in this file. ASIS is the width
    ''' argument of PrintBitmap and SetBitmap, and CENTER is the alignment of SetBitmap.
    ''' </summary>
    Private Const PTR_BM_ASIS As Integer = (-11)
    Private Const PTR_BM_CENTER As Integer = (-2)
    Private Const PTR_BM_LEFT As Integer = (-1)
    Private Const PTR_BM_RIGHT As Integer = (-3)

#End Region

#End Region

#Region "Class OPOS Device"
    ''' <summary>
    ''' Holds one late-bound control object and the device type that decides which operations it
    ''' accepts. Most operations set m_iRetCode to OPOS_ERROR and clear m_szError, return early if
    ''' the type does not match, then make one late-bound call inside Try. Failures therefore
    ''' surface as a return code plus LastError rather than as exceptions.
    ''' </summary>
    Public Class cOposDevice
        Public Enum eOposDeviceType
            eNone = 0
            eCashDrawer = 1
            ''' <summary>
            ''' No ProgID or registry lookup here handles eKeyLock, so FillCombo lists nothing for it
            ''' and Open reports "Device Not Supported".
            ''' </summary>
            eKeyLock = 7
            eLineDisplay = 2
            eMSR = 3
            ePOSPower = 4
            ePOSPrinter = 5
            eScanner = 6
        End Enum
        ''' <summary>
        ''' Late-bound COM control object created by Open from a ProgID, and Nothing before that and
        ''' again after Close. Every device call goes through this reference, and ISOpen only tests
        ''' it for Nothing.
        ''' </summary>
        Private m_objOPOSObject As Object = Nothing
        ''' <summary>
        ''' Filled from the printer's CapRecBitmap property once Open has enabled a printer.
        ''' </summary>
        Private m_bSupportsLogo As Boolean = False
        ''' <summary>
        ''' Selects which operations are allowed. OpenPort sets it through DeviceType before Open,
        ''' because Open's claim, enable and setup branches read this field rather than Open's
        ''' eDeviceType argument.
        ''' </summary>
        Private m_eDevice As eOposDeviceType
        ''' <summary>
        ''' Holds -1 until a control object's Open returns OPOS_SUCCESS. Close uses it to decide
        ''' whether to call the object's Close and whether to free the name in m_arrOpenDevices,
        ''' then resets it to -1.
        ''' </summary>
        Private m_iOposOpenResult As Integer = -1
        Private m_szPortName As String
        ''' <summary>
        ''' Result of the last operation, shared by all of them and exposed through ReturnCode. The
        ''' facade reads it straight after the call it wants to check, because the next operation
        ''' overwrites it.
        ''' </summary>
        Private m_iRetCode As Integer
        Private m_szError As String


        ''' <summary>
        ''' Station argument passed to PrintNormal, PrintBitmap and SetBitmap, so changing it
        ''' redirects all three.
        ''' </summary>
        Private Const PRINTER_STATION As Integer = 2
        ''' <summary>
        ''' Holds -1 until Claim returns OPOS_SUCCESS. Close calls Release only while this shows
        ''' success, then resets it to -1.
        ''' </summary>
        Private m_iOposClaimResult As Integer = -1


#Region "Properties"
        ''' <summary>
        ''' Exception message from the most recent failed late-bound call, or empty text. A nonzero
        ''' result code returned without an exception leaves it empty, so a caller can see a failure
        ''' that has no text.
        ''' </summary>
        Public ReadOnly Property LastError() As String
            Get
                If m_szError IsNot Nothing Then
                    Return m_szError
                Else
                    Return String.Empty
                End If
            End Get
        End Property
        ''' <summary>
        ''' Sends text to the printer station and returns the driver's result code, or -1 for a
        ''' non-printer or a caught exception. The object is not tested for Nothing here: the
        ''' late-bound call on Nothing throws, the Catch turns it into -1, and LastError holds the
        ''' exception message.
        ''' </summary>
        Public Function PrintNormal(ByVal szData As String) As Integer

            'Set Return Code
            m_iRetCode = OPOS_ERROR
            m_szError = String.Empty

            'Are We Allowed To Do This ?
            Select Case m_eDevice
                Case eOposDeviceType.ePOSPrinter
                    'OK
                Case Else
                    'Not Allowed - Exit 
                    Return m_iRetCode
            End Select

            'Try To Print
            Try
                m_iRetCode = m_objOPOSObject.PrintNormal(PRINTER_STATION, szData)
            Catch ex As Exception
                m_szError = ex.Message
                m_iRetCode = OPOS_ERROR
            End Try

            'Return Result
            Return m_iRetCode

        End Function




        ''' <summary>
        ''' Name given to the last Open call with a non-empty name, kept even when that Open failed.
        ''' Close uses it as the key to remove from m_arrOpenDevices.
        ''' </summary>
        Public ReadOnly Property PortName() As String
            Get
                If m_szPortName Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szPortName
                End If
            End Get
        End Property

        ''' <summary>
        ''' Display Text On Line Display At Screen Location (returns return code)
        ''' </summary>
        ''' <param name="iRow"></param>
        ''' <param name="iCol"></param>
        ''' <param name="szData"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function DisplayTextAt(ByVal iRow As Integer, ByVal iCol As Integer, ByVal szData As String) As Integer

            'Set Return Code
            m_iRetCode = OPOS_ERROR
            m_szError = String.Empty

            'Are We Allowed To Do This ?
            Select Case m_eDevice
                Case eOposDeviceType.eLineDisplay
                    'OK
                Case Else
                    'Not Allowed - Exit 
                    Return m_iRetCode
            End Select

            'Validate Parameters
            If m_objOPOSObject Is Nothing OrElse szData Is Nothing OrElse szData.Length = 0 Then
                'Exit
                Return m_iRetCode
            End If

            'Try To Print
            Try
                ' Callers pass 1-based positions and the control object receives 0-based ones. Row
                ' 1, column 1 becomes (0, 0), and row 2, column 5 becomes (1, 4). Nothing or empty
                ' text, or a missing object, already returned -1 above without touching LastError.
                m_iRetCode = m_objOPOSObject.DisplayTextAt((iRow - 1), (iCol - 1), szData, 0)
            Catch ex As Exception
                m_szError = ex.Message
                m_iRetCode = OPOS_ERROR
            End Try

            'Return Result
            Return m_iRetCode

        End Function
        ''' <summary>
        ''' Clear Display (Throws No Error)
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ClearDisplay() As Boolean
            'Set Return Code
            m_iRetCode = OPOS_ERROR
            ' Returns True on failure and False on success, since the result is m_iRetCode <> 0.
            ' For a non-display type the early Return hands back -1, which converts to True, so
            ' that path also reads as failure. The facade's ClearDisplay inverts this sense.
            m_szError = String.Empty

            'Are We Allowed To Do This ?
            Select Case m_eDevice
                Case eOposDeviceType.eLineDisplay
                    'OK
                Case Else
                    'Not Allowed - Exit 
                    Return m_iRetCode
            End Select

            'Validate Parameters
            If m_objOPOSObject Is Nothing Then
                'Exit
                Return (m_iRetCode <> 0)
            End If

            'Try To Print
            Try
                m_iRetCode = m_objOPOSObject.ClearText()
            Catch ex As Exception
                m_szError = ex.Message
                m_iRetCode = OPOS_ERROR
            End Try

            'Return Result
            Return (m_iRetCode <> 0)

        End Function

        Public ReadOnly Property ReturnCode() As Integer
            Get
                Return m_iRetCode
            End Get
        End Property

        ''' <summary>
        ''' Returns True if Opos Cash Drawer is Open
        ''' </summary>
        ''' <returns>False On Error OR Drawer Closed</returns>
        ''' <remarks></remarks>
        Public Function DrawerOpened() As Boolean

            ' bRet stays False unless the DrawerOpened read succeeds. ReturnCode tells the cases
            ' apart: it is 0 only after a successful read, and -1 for a wrong type, a missing
            ' object or an exception.
            Dim bRet As Boolean

            'Set Return Code
            m_iRetCode = OPOS_ERROR
            m_szError = String.Empty


            'Are We Allowed To Do This ?
            Select Case m_eDevice
                Case eOposDeviceType.eCashDrawer
                    'OK
                Case Else
                    'Not Allowed - Exit 
                    Return False
            End Select

            'Validate Parameters
            If m_objOPOSObject Is Nothing Then
                'Exit
                Return False
            End If

            'Try To Print
            Try
                ' DrawerOpened is read as a property and yields no result code, so success is set
                ' explicitly on the next line.
                bRet = m_objOPOSObject.DrawerOpened
                m_iRetCode = OPOS_SUCCESS
            Catch ex As Exception
                m_szError = ex.Message
                m_iRetCode = OPOS_ERROR
            End Try


            'Return Result
            Return bRet

        End Function
        ''' <summary>
        ''' Open The Cash Drawer (Throws No Error)
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function OpenDrawer() As Integer

            'Set Return Code
            m_iRetCode = OPOS_ERROR
            m_szError = String.Empty

            'Are We Allowed To Do This ?
            Select Case m_eDevice
                Case eOposDeviceType.eCashDrawer
                    'OK
                Case Else
                    'Not Allowed - Exit 
                    Return m_iRetCode
            End Select

            'Validate Parameters
            If m_objOPOSObject Is Nothing Then
                'Exit
                Return m_iRetCode
            End If

            'Try To Print
            Try
                ' The control object's own result code is returned unchanged, so the facade's
                ' OpenDrawer sees any OPOS_E_ value the driver reports.
                m_iRetCode = m_objOPOSObject.OpenDrawer()
            Catch ex As Exception
                m_szError = ex.Message
                m_iRetCode = OPOS_ERROR
            End Try

            'Return Result
            Return m_iRetCode

        End Function

        ''' <summary>
        ''' Read Data From Scanner (Throws No Error)
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetScannerData() As cOPOSScannerResult

            'Create Result
            Dim oRes As New cOPOSScannerResult
            ' The result starts as not OK with empty data and error text. The wrong-type early
            ' Return hands it back in this state, without the "No Data" text set at the end.
            oRes.m_szError = String.Empty
            oRes.m_bOK = False
            oRes.m_szData = String.Empty

            'Set Return Code
            Dim iRetCode As Integer = OPOS_ERROR

            'Are We Allowed To Do This ?
            Select Case m_eDevice
                Case eOposDeviceType.eScanner
                    'OK
                Case Else
                    'Not Allowed - Exit 
                    Return oRes
            End Select

            'Validate Parameters
            If m_objOPOSObject IsNot Nothing Then

                'Get Data Count
                Dim iDataCount As Integer = 0
                Try
                    ' Nothing is read unless the control object reports queued input. With a count
                    ' of 0 the loop is skipped and the final check marks the result "No Data". A
                    ' DataCount exception goes to this device's LastError, not to the result.
                    iDataCount = m_objOPOSObject.DataCount
                Catch ex As Exception
                    m_szError = ex.Message
                    iDataCount = 0
                End Try

                'Try To Read
                If iDataCount > 0 Then

                    'Enable
                    Try
                        ' Enabling data events is attempted before reading. A failure here is
                        ' recorded in LastError, but the reads still go ahead.
                        m_objOPOSObject.DataEventEnabled = True
                    Catch ex As Exception
                        m_szError = ex.Message
                    End Try

                    'Try To Read
                    For i As Integer = 1 To 3

                        'Read
                        Try
                            oRes.m_szData = m_objOPOSObject.ScanData
                            iRetCode = OPOS_SUCCESS
                        Catch ex As Exception
                            oRes.m_szError = ex.Message
                            iRetCode = OPOS_ERROR
                        End Try

                        'Did We Read Anything ?
                        If oRes.AnyData Then
                            'Clear
                            Try
                                m_objOPOSObject.ClearInput()
                            Catch ex As Exception
                                'Do Nothing
                            End Try
                            'Exit 
                            Exit For
                        End If

                        'Pause
                        System.Threading.Thread.Sleep(50)

                    Next

                    'Did We Read Something ?
                    If iRetCode = OPOS_SUCCESS Then
                        ' OK here only means the last ScanData read did not throw, even if it
                        ' returned empty text. The length check below overrides it.
                        oRes.m_bOK = True
                    End If

                End If

                'Flag Device Not Open
            Else
                oRes.m_szError = "OPOS Not Open"
            End If

            ' Every path that reaches this point is checked, so an empty read, a zero DataCount
            ' and a missing object all end as not OK with "No Data". In the missing-object case
            ' this overwrites the "OPOS Not Open" text.
            If oRes.m_szData.Length = 0 Then
                oRes.m_bOK = False
                oRes.m_szError = "No Data"
            End If

            'Return Result
            Return oRes


        End Function

        ''' <summary>
        ''' Uses the same read pattern as GetScannerData, but fetches Track1Data, Track2Data and
        ''' Track3Data on each attempt. Open sets DecodeData and ParseDecodeData for MSR devices
        ''' before any read reaches here.
        ''' </summary>
        Public Function GetMSRData() As cOPOSMSRResult

            'Create Result
            Dim oRes As New cOPOSMSRResult
            oRes.m_szError = String.Empty
            oRes.m_bOK = False
            oRes.m_szTrack1 = String.Empty
            oRes.m_szTrack2 = String.Empty
            oRes.m_szTrack3 = String.Empty

            'Set Return Code
            Dim iRetCode As Integer = OPOS_ERROR

            'Are We Allowed To Do This ?
            Select Case m_eDevice
                Case eOposDeviceType.eMSR
                    'OK
                Case Else
                    'Not Allowed - Exit 
                    Return oRes
            End Select

            'Validate Parameters
            If m_objOPOSObject IsNot Nothing Then

                'Get Data Count
                Dim iDataCount As Integer = 0
                Try
                    iDataCount = m_objOPOSObject.DataCount
                Catch ex As Exception
                    m_szError = ex.Message
                    iDataCount = 0
                End Try

                'Try To Read
                If iDataCount > 0 Then

                    'Enable
                    Try
                        m_objOPOSObject.DataEventEnabled = True
                    Catch ex As Exception
                        m_szError = ex.Message
                    End Try

                    'Try To Read
                    For i As Integer = 1 To 3

                        'Read
                        Try
                            ' Each track read overwrites iRetCode, so after the three reads it
                            ' reflects only the Track3Data read. An earlier track's failure is
                            ' visible only through m_szError, which also keeps just the latest
                            ' message.
                            oRes.m_szTrack1 = m_objOPOSObject.Track1Data
                            iRetCode = OPOS_SUCCESS
                        Catch ex As Exception
                            oRes.m_szError = ex.Message
                            iRetCode = OPOS_ERROR
                        End Try

                        Try
                            oRes.m_szTrack2 = m_objOPOSObject.Track2Data
                            iRetCode = OPOS_SUCCESS
                        Catch ex As Exception
                            oRes.m_szError = ex.Message
                            iRetCode = OPOS_ERROR
                        End Try

                        Try
                            oRes.m_szTrack3 = m_objOPOSObject.Track3Data
                            iRetCode = OPOS_SUCCESS
                        Catch ex As Exception
                            oRes.m_szError = ex.Message
                            iRetCode = OPOS_ERROR
                        End Try
                        
                        'Did We Read Anything ?
                        If oRes.AnyData Then
                            'Clear
                            Try
                                m_objOPOSObject.ClearInput()
                            Catch ex As Exception
                                'Do Nothing
                            End Try
                            'Exit 
                            Exit For
                        End If

                        'Pause
                        System.Threading.Thread.Sleep(50)

                    Next

                    'Did We Read Something ?
                    If iRetCode = OPOS_SUCCESS Then
                        oRes.m_bOK = True
                    End If

                End If

                'Flag Device Not Open
            Else
                oRes.m_szError = "OPOS Not Open"
            End If

            ' Forces the result to not OK when all three tracks are empty. A single non-empty
            ' track, for example Track2 alone, is enough to avoid this override.
            If oRes.m_szTrack1.Length = 0 AndAlso oRes.m_szTrack2.Length = 0 AndAlso oRes.m_szTrack3.Length = 0 Then
                oRes.m_bOK = False
                oRes.m_szError = "No Data"
            End If

            'Return Result
            Return oRes

        End Function


        ''' <summary>
        ''' Prints the file at the printer station with PTR_BM_ASIS as the width and -1, the same
        ''' value as PTR_BM_LEFT, as the alignment. Like PrintNormal it does not test the object for
        ''' Nothing, and any resulting exception becomes -1 with its message in LastError.
        ''' </summary>
        Public Function PrintBitmap(ByVal szFileName As String) As Integer

            'Set Return Code
            m_iRetCode = OPOS_ERROR
            m_szError = String.Empty

            'Are We Allowed To Do This ?
            Select Case m_eDevice
                Case eOposDeviceType.ePOSPrinter
                    'OK
                Case Else
                    'Not Allowed - Exit 
                    Return m_iRetCode
            End Select

            'Try To Print
            Try
                m_iRetCode = m_objOPOSObject.PrintBitmap(PRINTER_STATION, szFileName, PTR_BM_ASIS, -1)
            Catch ex As Exception
                m_szError = ex.Message
                m_iRetCode = OPOS_ERROR
            End Try

            'Return Result
            Return m_iRetCode

        End Function
        ''' <summary>
        ''' Registers the file under bitmap number iBitmapNo for the printer station with
        ''' PTR_BM_ASIS width and PTR_BM_CENTER alignment. Arguments go in the OPOS SetBitmap order:
        ''' number, station, file, width, alignment.
        ''' </summary>
        Public Function SetBitmap(ByVal szFileName As String, ByVal iBitmapNo As Int32) As Integer

            'Set Return Code
            m_iRetCode = OPOS_ERROR
            m_szError = String.Empty

            'Are We Allowed To Do This ?
            Select Case m_eDevice
                Case eOposDeviceType.ePOSPrinter
                    'OK
                Case Else
                    'Not Allowed - Exit 
                    Return m_iRetCode
            End Select

            'Try To Print
            Try
                m_iRetCode = m_objOPOSObject.SetBitmap(iBitmapNo, PRINTER_STATION, szFileName, PTR_BM_ASIS, PTR_BM_CENTER)
            Catch ex As Exception
                m_szError = ex.Message
                m_iRetCode = OPOS_ERROR
            End Try

            'Return Result
            Return m_iRetCode

        End Function
        ''' <summary>
        ''' The getter returns the character set itself, or -1 for a wrong type or an exception. The
        ''' setter does nothing for non-printers, and unlike the other operations it neither resets
        ''' m_iRetCode nor clears m_szError. SetCodePage therefore reads the value back through the
        ''' getter to confirm a write.
        ''' </summary>
        Public Property CharacterSet() As Integer
            Get
                'Set Return Code
                m_iRetCode = OPOS_ERROR
                m_szError = String.Empty

                'Are We Allowed To Do This ?
                Select Case m_eDevice
                    Case eOposDeviceType.ePOSPrinter
                        'OK
                    Case Else
                        'Not Allowed - Exit
                        Return m_iRetCode
                End Select

                'Try To Get Property
                Try
                    m_iRetCode = m_objOPOSObject.CharacterSet
                Catch ex As Exception
                    m_szError = ex.Message
                    m_iRetCode = OPOS_ERROR
                End Try

                'Return Result
                Return m_iRetCode

            End Get
            Set(ByVal value As Integer)

                'Are We Allowed To Do This ?
                Select Case m_eDevice
                    Case eOposDeviceType.ePOSPrinter
                        'OK
                    Case Else
                        'Not Allowed - Exit
                        Exit Property
                End Select

                'Try To Set Property
                Try
                    m_objOPOSObject.CharacterSet = value
                Catch ex As Exception
                    m_szError = ex.Message
                End Try
            End Set
        End Property

        ''' <summary>
        ''' Both branches do the same thing for every device type. The getter yields False when the
        ''' read throws, including when there is no object, and the setter only records a failure in
        ''' LastError.
        ''' </summary>
        Public Property DeviceEnabled() As Boolean
            Get
                Dim bRet As Boolean = False

                'Are We Allowed To Do This ?
                Select Case m_eDevice
                    Case eOposDeviceType.ePOSPrinter
                        Try
                            bRet = m_objOPOSObject.DeviceEnabled
                        Catch ex As Exception
                            m_szError = ex.Message
                        End Try
                    Case Else
                        Try
                            bRet = m_objOPOSObject.DeviceEnabled
                        Catch ex As Exception
                            m_szError = ex.Message
                        End Try
                End Select

                'Return Result
                Return bRet

            End Get
            Set(ByVal value As Boolean)

                'Are We Allowed To Do This ?
                Select Case m_eDevice
                    Case eOposDeviceType.ePOSPrinter
                        'Try To Set Property
                        Try
                            m_objOPOSObject.DeviceEnabled = value
                        Catch ex As Exception
                            m_szError = ex.Message
                        End Try
                    Case Else
                        Try
                            m_objOPOSObject.DeviceEnabled = value
                        Catch ex As Exception
                            m_szError = ex.Message
                        End Try
                End Select
            End Set
        End Property

        ''' <summary>
        ''' True whenever a control object reference is held, for any device type, and the device
        ''' itself is not queried. Open's failure path calls Close, which drops the reference, so a
        ''' failed Open leaves this False.
        ''' </summary>
        Public ReadOnly Property ISOpen() As Boolean
            Get
                Select Case m_eDevice
                    Case eOposDeviceType.ePOSPrinter
                        If m_objOPOSObject IsNot Nothing Then
                            Return True
                        Else
                            Return False
                        End If
                    Case Else
                        If m_objOPOSObject IsNot Nothing Then
                            Return True
                        Else
                            Return False
                        End If
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Sets the control object's RecLineChars only for a printer that has an object. For any
        ''' other type it does nothing and leaves m_iRetCode as the previous operation set it.
        ''' </summary>
        Public Sub RecLineChars(ByVal iWidth As Integer)

            'Are We Allowed To Do This ?
            Select Case m_eDevice
                Case eOposDeviceType.ePOSPrinter
                    'Set Property
                    If m_objOPOSObject IsNot Nothing Then
                        'Try To Set Property
                        Try
                            m_objOPOSObject.RecLineChars = iWidth
                            m_iRetCode = OPOS_SUCCESS
                        Catch ex As Exception
                            m_szError = ex.Message
                            m_szError = ex.Message
                            m_iRetCode = OPOS_ERROR
                        End Try
                    End If

            End Select

        End Sub

        ''' <summary>
        ''' Must be set before Open, as OpenPort does. Changing it later changes which operations
        ''' pass their type check without touching the open device.
        ''' </summary>
        Public Property DeviceType() As eOposDeviceType
            Get
                Return m_eDevice
            End Get
            Set(ByVal value As eOposDeviceType)
                m_eDevice = value
            End Set
        End Property

#End Region

#Region "Open & Close"
        ''' <summary>
        ''' Opens szDeviceName for this instance and reports OK plus error text. Under the shared
        ''' lock it refuses names already in m_arrOpenDevices, then tries each ProgID until one
        ''' creates and opens. It then claims, enables and runs per-type setup. Any failure calls
        ''' Close to undo partial work, and success adds the lower-cased name to the shared table.
        ''' The first captured exception message is kept, and only when none was captured does
        ''' OPOSErrorDesc supply text from a result code.
        ''' </summary>
        Public Function Open(ByVal szAppPath As String, ByVal eDeviceType As eOposDeviceType, ByVal szDeviceName As String) As cOPOSResult

            'Dim Vars
            Dim iRes As Integer = OPOS_SUCCESS

            'Create Result
            Dim oRes As New cOPOSResult
            oRes.m_szError = String.Empty

            'Validate Parameters
            If szDeviceName Is Nothing Then szDeviceName = String.Empty
            ' An empty or Nothing name skips everything and returns "No Device Name Specified"
            ' without taking the lock.
            If szDeviceName.Length > 0 Then

                'Save Port Name
                m_szPortName = szDeviceName

                ' The check for an already-open name and the later Add happen under the same lock,
                ' so two instances cannot both pass the check for one name. Close also takes
                ' m_objLock. Because SyncLock uses re-entrant Monitor locks, calling Close from
                ' inside this block on the same thread does not deadlock.
                SyncLock m_objLock

                    Try

                        'Is Device+Port Is Shared List ? 
                        If m_arrOpenDevices.ContainsKey(szDeviceName.ToLower) Then

                            oRes.m_bOK = False
                            oRes.m_szError = "Port Already Open"

                        Else

                            'Get Full List Of Device References To Try
                            Dim arrCCO As ArrayList = GetCCODescriptions(eDeviceType)
                            If arrCCO.Count > 0 Then
                                ' Try Each OPOS Compliant CCO
                                For Each szCCO As String In arrCCO
                                    'Try To Create The Object
                                    Try
                                        ' CreateObject builds a late-bound COM instance from the
                                        ' ProgID. A ProgID that is not registered throws and is
                                        ' logged, and the loop moves on with the object set to
                                        ' Nothing.
                                        m_objOPOSObject = CreateObject(szCCO)
                                    Catch ex As Exception
                                        cLog.Log(szAppPath, cLog.eLogType.eOPOS, "CreateObject Error: " & szCCO & " Ex: " & ex.Message)
                                        m_szError = ex.Message
                                        oRes.m_szError = ex.Message
                                        m_objOPOSObject = Nothing
                                    End Try

                                    'We Created It - Now Try To Open It
                                    If m_objOPOSObject IsNot Nothing Then
                                        'Try To Open It
                                        Try
                                            ' Open returns the OPOS result code, and any nonzero
                                            ' code or exception is logged before the next ProgID
                                            ' is tried. When every candidate fails,
                                            ' m_objOPOSObject keeps the reference from the last
                                            ' attempt until the failure path calls Close.
                                            m_iOposOpenResult = m_objOPOSObject.Open(szDeviceName)
                                        Catch ex As Exception
                                            cLog.Log(szAppPath, cLog.eLogType.eOPOS, "Open Error: " & szDeviceName & " Ex: " & ex.Message)
                                            m_szError = ex.Message
                                            oRes.m_szError = ex.Message
                                            m_iOposOpenResult = OPOS_ERROR
                                        End Try

                                        ' Clearing both error fields here stops a message from an
                                        ' earlier failed ProgID from being reported after a later
                                        ' one opens.
                                        If m_iOposOpenResult = OPOS_SUCCESS Then
                                            m_szError = String.Empty
                                            oRes.m_szError = String.Empty
                                            'Opened - Exit
                                            Exit For
                                        Else
                                            cLog.Log(szAppPath, cLog.eLogType.eOPOS, "OpenResult: " & m_iOposOpenResult)
                                        End If
                                    End If
                                Next
                            Else
                                'No Supported Com Objects
                                oRes.m_szError = "Device Not Supported"
                            End If

                            'Did We Open It ?
                            If m_iOposOpenResult = OPOS_SUCCESS Then

                                'Claim it ...
                                Select Case Me.m_eDevice
                                    ' Claim asks for exclusive access, and 1000 is passed as its
                                    ' OPOS timeout argument in milliseconds. The two branches are
                                    ' identical except that only the non-printer branch logs the
                                    ' exception.
                                    Case eOposDeviceType.ePOSPrinter
                                        If m_objOPOSObject IsNot Nothing Then
                                            'Claim
                                            Try
                                                m_iOposClaimResult = m_objOPOSObject.Claim(1000)
                                            Catch ex As Exception
                                                m_szError = ex.Message
                                                oRes.m_szError = ex.Message
                                                m_iOposClaimResult = OPOS_ERROR
                                            End Try
                                        End If
                                    Case Else
                                        If m_objOPOSObject IsNot Nothing Then
                                            'Claim
                                            Try
                                                m_iOposClaimResult = m_objOPOSObject.Claim(1000)
                                            Catch ex As Exception
                                                cLog.Log(szAppPath, cLog.eLogType.eOPOS, "Claim Ex: " & ex.Message)
                                                m_szError = ex.Message
                                                oRes.m_szError = ex.Message
                                                m_iOposClaimResult = OPOS_ERROR
                                            End Try
                                        End If
                                End Select

                                'Did We Claim & Open It ? 
                                If m_iOposClaimResult = OPOS_SUCCESS Then

                                    'Enable It ......
                                    Select Case Me.m_eDevice
                                        ' The printer branch sets iRes explicitly, while other
                                        ' types rely on iRes still holding its initial
                                        ' OPOS_SUCCESS. Either way iRes is -1 only when enabling
                                        ' threw.
                                        Case eOposDeviceType.ePOSPrinter
                                            If m_objOPOSObject IsNot Nothing Then
                                                Try
                                                    m_objOPOSObject.DeviceEnabled = True
                                                    iRes = OPOS_SUCCESS
                                                Catch ex As Exception
                                                    cLog.Log(szAppPath, cLog.eLogType.eOPOS, "DeviceEnabled Ex: " & ex.Message)
                                                    m_szError = ex.Message
                                                    oRes.m_szError = ex.Message
                                                    iRes = OPOS_ERROR
                                                End Try
                                            End If
                                        Case Else
                                            If m_objOPOSObject IsNot Nothing Then
                                                Try
                                                    m_objOPOSObject.DeviceEnabled = True
                                                Catch ex As Exception
                                                    cLog.Log(szAppPath, cLog.eLogType.eOPOS, "DeviceEnabled Ex: " & ex.Message)
                                                    m_szError = ex.Message
                                                    oRes.m_szError = ex.Message
                                                    iRes = OPOS_ERROR
                                                End Try
                                            End If
                                    End Select

                                    'Did We Enable It ?
                                    If iRes = OPOS_SUCCESS Then
                                        'Success
                                        oRes.m_bOK = True

                                        'Is It A Printer - Does It Support Logos ?
                                        Select Case Me.m_eDevice
                                            ' Post-enable setup. Its failures are logged and
                                            ' stored in LastError but do not change the OK result.
                                            ' Every branch logs with the text "CapRecBitmap
                                            ' DevType:" whatever property actually failed.
                                            Case eOposDeviceType.ePOSPrinter
                                                Try
                                                    m_bSupportsLogo = m_objOPOSObject.CapRecBitmap
                                                Catch ex As Exception
                                                    cLog.Log(szAppPath, cLog.eLogType.eOPOS, "CapRecBitmap DevType: " & m_eDevice & " Ex: " & ex.Message)
                                                    m_szError = ex.Message
                                                End Try
                                            ' MSR and scanner devices start with data events off
                                            ' and decoding on. GetMSRData and GetScannerData
                                            ' switch data events on later, just before reading.
                                            Case eOposDeviceType.eMSR
                                                Try
                                                    m_objOPOSObject.DataEventEnabled = False
                                                    m_objOPOSObject.DecodeData = True
                                                    m_objOPOSObject.ParseDecodeData = True
                                                Catch ex As Exception
                                                    cLog.Log(szAppPath, cLog.eLogType.eOPOS, "CapRecBitmap DevType: " & m_eDevice & " Ex: " & ex.Message)
                                                    m_szError = ex.Message
                                                End Try
                                            Case eOposDeviceType.eScanner
                                                Try
                                                    m_objOPOSObject.DataEventEnabled = False
                                                    m_objOPOSObject.DecodeData = True
                                                Catch ex As Exception
                                                    cLog.Log(szAppPath, cLog.eLogType.eOPOS, "CapRecBitmap DevType: " & m_eDevice & " Ex: " & ex.Message)
                                                    m_szError = ex.Message
                                                End Try
                                        End Select

                                    Else
                                        'DeviceEnabled Failed
                                        If oRes.m_szError.Length = 0 Then oRes.m_szError = cOpos.OPOSErrorDesc(iRes)
                                    End If
                                Else
                                    'Claim Failed
                                    If oRes.m_szError.Length = 0 Then oRes.m_szError = cOpos.OPOSErrorDesc(m_iOposClaimResult)
                                End If
                            Else
                                'Open Failed 
                                If oRes.m_szError.Length = 0 Then oRes.m_szError = cOpos.OPOSErrorDesc(m_iOposOpenResult)
                            End If

                            'Did It Fail ?
                            If oRes.m_bOK = False Then
                                ' Close tears down whatever was reached: it disables, releases
                                ' only if claimed, closes only if opened, and drops the object.
                                ' The name was never added on this path, so the shared table is
                                ' untouched.
                                Call Close()
                            Else
                                'Register The Port As a Shared Device
                                If m_iOposOpenResult = OPOS_SUCCESS AndAlso _
                                   m_arrOpenDevices.ContainsKey(szDeviceName.ToLower) = False Then m_arrOpenDevices.Add(szDeviceName.ToLower, Nothing)
                            End If

                        End If

                    Catch ex As Exception
                        ' Catches anything not handled inside, for example from GetCCODescriptions
                        ' or the shared table. The result stays not OK, and Close is not called on
                        ' this path.
                        cLog.Log(szAppPath, cLog.eLogType.eOPOS, "Open Ex: " & m_eDevice & " Ex: " & ex.Message)
                        oRes.m_szError = "Error: " & ex.Message
                    End Try

                End SyncLock

            Else

                'No Device Name
                oRes.m_szError = "No Device Name Specified"

            End If

            'Return Result
            Return oRes

        End Function

        ''' <summary>
        ''' Frees the name first under the shared lock, then disables, releases and closes in that
        ''' order, each step in its own Try so one failure does not stop the rest. Release and the
        ''' object's Close run only when the stored claim and open results show success. Both
        ''' results then return to -1 and the reference to Nothing, so a second Close finds nothing
        ''' to do.
        ''' </summary>
        Public Sub Close()

            'Free Up Device
            SyncLock m_objLock
                ' Removal depends on this instance's own open result, so an instance that never
                ' opened successfully leaves other instances' names in place.
                If m_iOposOpenResult = OPOS_SUCCESS AndAlso _
                   m_arrOpenDevices.ContainsKey(PortName.ToLower) = True Then
                    m_arrOpenDevices.Remove(PortName.ToLower)
                End If
            End SyncLock


            ' The printer and default branches perform the same steps; only the order of the final
            ' two assignments differs.
            Select Case Me.m_eDevice
                Case eOposDeviceType.ePOSPrinter
                    'Check I exist
                    If m_objOPOSObject IsNot Nothing Then
                        'Disable
                        Try
                            m_objOPOSObject.DeviceEnabled = False
                        Catch ex As Exception
                            m_szError = ex.Message
                        End Try

                        'Release
                        If m_iOposClaimResult = OPOS_SUCCESS Then
                            Try
                                m_objOPOSObject.Release()
                            Catch ex As Exception
                                m_szError = ex.Message
                            End Try
                        End If
                        m_iOposClaimResult = -1

                        'Close
                        If m_iOposOpenResult = OPOS_SUCCESS Then
                            Try
                                m_objOPOSObject.Close()
                            Catch ex As Exception
                                m_szError = ex.Message
                            End Try
                        End If

                    End If

                    'Release 
                    m_objOPOSObject = Nothing
                    m_iOposOpenResult = -1
                Case Else
                    'Check I exist
                    If m_objOPOSObject IsNot Nothing Then
                        'Disable
                        Try
                            m_objOPOSObject.DeviceEnabled = False
                        Catch ex As Exception
                            m_szError = ex.Message
                        End Try
                        If m_iOposClaimResult = OPOS_SUCCESS Then
                            'Release
                            Try
                                m_objOPOSObject.Release()
                            Catch ex As Exception
                                m_szError = ex.Message
                            End Try
                        End If
                        m_iOposClaimResult = -1
                        If m_iOposOpenResult = OPOS_SUCCESS Then
                            'Close
                            Try
                                m_objOPOSObject.Close()
                            Catch ex As Exception
                                m_szError = ex.Message
                            End Try
                        End If
                    End If
                    m_iOposOpenResult = -1
                    m_objOPOSObject = Nothing
            End Select


        End Sub
#End Region

    End Class
    ''' <summary>
    ''' m_bOK and m_szError are set separately. Success leaves m_szError empty, but a failure can
    ''' also carry empty text, for example a print call that returned a nonzero code without an
    ''' exception.
    ''' </summary>
    Public Class cOPOSResult
        Public m_bOK As Boolean = False
        Public m_szError As String = String.Empty
    End Class
    ''' <summary>
    ''' In DrawerOpened, m_bDrawerOpened is the drawer state that was read. In OpenDrawer it only
    ''' means the open command returned success.
    ''' </summary>
    Public Class cOPOSDrawerResult
        Public m_bOK As Boolean = False
        Public m_szError As String = String.Empty
        Public m_bDrawerOpened As Boolean
    End Class
    Public Class cOPOSScannerResult
        Public m_bOK As Boolean = False
        Public m_szError As String = String.Empty
        Public m_szData As String = String.Empty
        ''' <summary>
        ''' True only for non-empty text. GetScannerData uses it to stop retrying and to decide when
        ''' to call ClearInput.
        ''' </summary>
        Public ReadOnly Property AnyData() As Boolean
            Get
                If m_szData IsNot Nothing AndAlso m_szData.Length > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property
    End Class
    Public Class cOPOSMSRResult
        Public m_bOK As Boolean = False
        Public m_szError As String = String.Empty
        Public m_szTrack1 As String = String.Empty
        Public m_szTrack2 As String = String.Empty
        Public m_szTrack3 As String = String.Empty
        ''' <summary>
        ''' True when any one of the three tracks has text. GetMSRData stops retrying on the first
        ''' such read.
        ''' </summary>
        Public ReadOnly Property AnyData() As Boolean
            Get
                If m_szTrack1 IsNot Nothing AndAlso m_szTrack1.Length > 0 Then
                    Return True
                ElseIf m_szTrack2 IsNot Nothing AndAlso m_szTrack2.Length > 0 Then
                    Return True
                ElseIf m_szTrack3 IsNot Nothing AndAlso m_szTrack3.Length > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Process-wide set of lower-cased device names currently opened by any cOposDevice. Only the
    ''' keys are used, and every value is Nothing. Open adds names and Close removes them, both
    ''' under m_objLock.
    ''' </summary>
    Public Shared m_arrOpenDevices As New Hashtable
    ''' <summary>
    ''' Lock object shared by all instances, guarding every access to m_arrOpenDevices in this file.
    ''' </summary>
    Public Shared m_objLock As New Object

#End Region

#Region "Port Properties"
    ''' <summary>
    ''' Always True regardless of device state; nothing is read from the device.
    ''' </summary>
    Public ReadOnly Property DsrHolding() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Delegates to the device's Close; the If True condition means it always runs.
    ''' </summary>
    Public Sub ClosePort()
        If True Then
            'Close Port
            m_objOPOSDevice.Close()
        End If
    End Sub
    ''' <summary>
    ''' Like DsrHolding, a fixed True that does not consult the device.
    ''' </summary>
    Public ReadOnly Property CTSHolding() As Boolean
        Get
            Return True
        End Get
    End Property

    'Port Name + Device Type - MUST be Unique
    Private m_objOPOSDevice As cOposDevice = New cOposDevice
    Private m_iOposClaimResult As Integer = OPOS_ERROR
    Private m_iOposOpenResult As Integer = OPOS_ERROR
    Private m_szPortName As String = String.Empty

    Public ReadOnly Property PortName() As String
        Get
            If m_szPortName Is Nothing Then
                Return String.Empty
            Else
                Return m_szPortName
            End If
        End Get
    End Property

    Public ReadOnly Property ISOpen() As Boolean
        Get
            Return m_objOPOSDevice.ISOpen
        End Get
    End Property

#Region "Results & End User Errors"

    ''' <summary>
    ''' Turns a result code into short text for callers. 0 gives empty text, 101 to 115 give fixed
    ''' names, and anything else, such as the local -1, gives "Unknown OPOS Error -1".
    ''' cOposDevice.Open can call it despite Private because nested classes see their container's
    ''' private members.
    ''' </summary>
    Private Shared Function OPOSErrorDesc(ByVal iErr As Integer) As String

        Dim szErrorMessage As String = String.Empty

        Select Case iErr
            Case OPOS_SUCCESS
                szErrorMessage = String.Empty
            Case OPOS_E_CLOSED
                szErrorMessage = "OPOS CLOSED"
            Case OPOS_E_CLAIMED
                szErrorMessage = "OPOS CLAIMED"
            Case OPOS_E_NOTCLAIMED
                szErrorMessage = "OPOS NOTCLAIMED"
            Case OPOS_E_NOSERVICE
                szErrorMessage = "OPOS NOSERVICE"
            Case OPOS_E_DISABLED
                szErrorMessage = "OPOS DISABLED"
            Case OPOS_E_ILLEGAL
                szErrorMessage = "OPOS ILLEGAL"
            Case OPOS_E_NOHARDWARE
                szErrorMessage = "OPOS NOHARDWARE"
            Case OPOS_E_OFFLINE
                szErrorMessage = "OPOS OFFLINE"
            Case OPOS_E_NOEXIST
                szErrorMessage = "OPOS NOEXIST"
            Case OPOS_E_EXISTS
                szErrorMessage = "OPOS EXISTS"
            Case OPOS_E_FAILURE
                szErrorMessage = "OPOS FAILURE"
            Case OPOS_E_TIMEOUT
                szErrorMessage = "OPOS TIMEOUT"
            Case OPOS_E_BUSY
                szErrorMessage = "OPOS BUSY"
            Case OPOS_E_EXTENDED
                szErrorMessage = "OPOS EXTENDED"
            Case OPOS_E_DEPRECATED
                szErrorMessage = "OPOS DEPRECATED"
            Case Else
                szErrorMessage = "Unknown OPOS Error " & CStr(iErr)
        End Select

        Return szErrorMessage

    End Function
#End Region

    ''' <summary>
    ''' Returns the ProgIDs to try for a device type. The plain name comes first, then every ProgID
    ''' or VersionIndependentProgID registered under CLSID that contains it, ignoring case, but is
    ''' not equal to it, e.g. "Opos.POSPrinter.1". ePOSPower, eKeyLock and eNone give an empty
    ''' list, which Open reports as "Device Not Supported". Registry errors are swallowed and leave
    ''' just the plain name.
    ''' </summary>
    Public Shared Function GetCCODescriptions(ByVal eDeviceType As cOposDevice.eOposDeviceType) As ArrayList

        'Validate Parameter
        Dim arrRet As New ArrayList

        'Find Relevant Port Service In Registry
        Select Case eDeviceType
            Case cOposDevice.eOposDeviceType.eCashDrawer
                arrRet.Add("Opos.CashDrawer")
            Case cOposDevice.eOposDeviceType.ePOSPrinter
                arrRet.Add("Opos.POSPrinter")
            Case cOposDevice.eOposDeviceType.eLineDisplay
                arrRet.Add("Opos.LineDisplay")
            Case cOposDevice.eOposDeviceType.eMSR
                arrRet.Add("Opos.MSR")
            Case cOposDevice.eOposDeviceType.eScanner
                ' This spelling differs in case from the other names, but CheckId compares
                ' lower-cased text, so matching still works.
                arrRet.Add("OPOS.Scanner")
        End Select

        'Check For CC ID - Overcomes Issue of Calling Version In ComboBox Without Specific Version
        If arrRet.Count = 1 Then

            ' The registry scan runs only for the five types that received a base name above.
            Dim szRet As String = CStr(arrRet(0))

            'Wow6432Node
            Dim regKey As Microsoft.Win32.RegistryKey
            Dim szWowNode As String = String.Empty
            ' On 64-bit Windows the WOW6432Node\CLSID branch, the 32-bit registry view, is scanned
            ' instead of CLSID.
            If cLicenceInfo.Is64BitOperatingSystem Then
                szWowNode = "WOW6432Node\CLSID"
            Else
                szWowNode = "CLSID"
            End If
            Try
                regKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(szWowNode, False)
            Catch ex As Exception
                regKey = Nothing
            End Try
            If regKey IsNot Nothing Then
                Dim arrSubKeyIDs() As String
                Try
                    arrSubKeyIDs = regKey.GetSubKeyNames()
                Catch ex As Exception
                    arrSubKeyIDs = Nothing
                End Try
                If arrSubKeyIDs IsNot Nothing Then
                    ' Every CLSID subkey is inspected, so the work grows with the number of
                    ' registered COM classes. Found IDs follow registry enumeration order after
                    ' the base name.
                    For Each szKey As String In arrSubKeyIDs
                        ' Both subkeys are checked for each class without a duplicate check, so an
                        ' ID found under both appears twice. Open reaches the second copy only if
                        ' the first attempt fails.
                        CheckId(regKey, szRet, szKey, "ProgID", arrRet)
                        CheckId(regKey, szRet, szKey, "VersionIndependentProgID", arrRet)
                    Next
                End If
                regKey.Close()
                regKey = Nothing
            End If

        End If

        'Return Result
        Return arrRet

    End Function

    ''' <summary>
    ''' Opens CLSID\szKey\szSubKey, reads its default value, and appends it when it contains szRet
    ''' but differs from it, ignoring case. With szRet "Opos.MSR", a value "OPOS.MSR.1" is added
    ''' while "opos.msr" is not. A missing subkey or an unreadable value leaves arrRet unchanged.
    ''' </summary>
    Private Shared Sub CheckId(ByVal regKey As Microsoft.Win32.RegistryKey, ByVal szRet As String, ByVal szKey As String, ByVal szSubKey As String, ByRef arrRet As ArrayList)

        'Open
        Dim key As Microsoft.Win32.RegistryKey = Nothing
        Try
            key = regKey.OpenSubKey(szKey & "\" & szSubKey, False)
        Catch ex As Exception
            key = Nothing
        End Try

        If key IsNot Nothing Then

            'Get Name Key
            Dim szId As String
            Try
                ' GetValue("") reads the key's default value. A missing default yields Nothing,
                ' which the next check filters out.
                szId = CStr(key.GetValue(""))
            Catch ex As Exception
                szId = Nothing
            End Try

            'Add
            If szId IsNot Nothing AndAlso _
               szId.ToLower.Contains(szRet.ToLower) AndAlso _
               szId.ToLower <> szRet.ToLower Then arrRet.Add(szId)

            'Close
            key.Close()
            key = Nothing

        End If

    End Sub

    'Fill Combo With Ports
    Public Shared Sub FillCombo(ByVal eDeviceType As cOposDevice.eOposDeviceType, ByVal objCombo As CustomControl.ComboBoxEx)

        'Create Temp Vars
        Dim regOLE As Microsoft.Win32.RegistryKey = Nothing
        Dim regSoftware As Microsoft.Win32.RegistryKey = Nothing
        Dim regServiceOPOS As Microsoft.Win32.RegistryKey = Nothing
        Dim regOLEForRetail As Microsoft.Win32.RegistryKey = Nothing
        Dim regDevice As Microsoft.Win32.RegistryKey = Nothing
        Dim arrDevices(), arrValues() As String
        Dim regDevSno As Microsoft.Win32.RegistryKey = Nothing
        Dim regSno As Microsoft.Win32.RegistryKey = Nothing
        Dim szSoftwareToSelect As String = String.Empty
        Dim cboItem As CustomControl.ComboBoxExItem
        Dim szSno As String

        ' Tracks names already added so each appears once. The Hashtable compares keys
        ' case-sensitively, so names that differ only in case are both listed.
        Dim arrServicePortsAdded As New Hashtable

        'Get Selected Item
        If objCombo.SelectedItemData IsNot Nothing Then
            ' The current selection is captured before the list is cleared so the same name can be
            ' reselected if it is found again. That match ignores case.
            szSoftwareToSelect = CStr(objCombo.SelectedItemData)
        End If

        'Clear Combo
        objCombo.Items.Clear()
        objCombo.AddCol(1, 500)


        'Get All OPOS Compliant Printers, Cash Drawers, Scanners And Displays
        If cLicenceInfo.Is64BitOperatingSystem Then
            'Get Registry Key
            Try
                ' On 64-bit Windows the list is read from Software\WOW6432Node\OLEforRetail,
                ' otherwise from Software\OLEforRetail. Any failure to open these keys leaves the
                ' combo empty.
                regSoftware = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software", False)
                If regSoftware IsNot Nothing Then
                    regOLE = regSoftware.OpenSubKey("WOW6432Node", False)
                    If regOLE IsNot Nothing Then
                        regOLEForRetail = regOLE.OpenSubKey("OLEforRetail", False)
                    End If
                End If
            Catch ex As Exception
                'Do Nothing
            End Try
        Else
            'Get Registry Key
            Try
                regSoftware = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software", False)
                If regSoftware IsNot Nothing Then
                    regOLEForRetail = regSoftware.OpenSubKey("OLEforRetail", False)
                End If
            Catch ex As Exception
                'Do Nothing
            End Try
        End If

        'Did We Find Them?
        If regOLEForRetail IsNot Nothing Then
            'Open Sub Tree
            Try
                regServiceOPOS = regOLEForRetail.OpenSubKey("ServiceOPOS", False)
            Catch ex As Exception
                regServiceOPOS = Nothing
            End Try
            If regServiceOPOS IsNot Nothing Then

                'Get Type
                Dim szDeviceType As String = String.Empty
                ' eKeyLock and eNone get no type name, so the combo stays empty for them.
                ' ePOSPower is listed even though GetCCODescriptions gives it no ProgID.
                Select Case eDeviceType
                    Case cOposDevice.eOposDeviceType.eCashDrawer
                        szDeviceType = "CashDrawer"
                    Case cOposDevice.eOposDeviceType.eLineDisplay
                        szDeviceType = "LineDisplay"
                    Case cOposDevice.eOposDeviceType.eMSR
                        szDeviceType = "MSR"
                    Case cOposDevice.eOposDeviceType.ePOSPower
                        szDeviceType = "POSPower"
                    Case cOposDevice.eOposDeviceType.ePOSPrinter
                        szDeviceType = "POSPrinter"
                    Case cOposDevice.eOposDeviceType.eScanner
                        szDeviceType = "Scanner"
                End Select

                'Try To Load Printers And Display Options From Registry
                If szDeviceType.Length > 0 Then

                    'Open Key
                    Try
                        regDevice = regServiceOPOS.OpenSubKey(szDeviceType, False)
                    Catch ex As Exception
                        regDevice = Nothing
                    End Try
                    If regDevice IsNot Nothing Then
                        'Get Types To Choose From 
                        Try
                            arrDevices = regDevice.GetSubKeyNames
                        Catch ex As Exception
                            arrDevices = Nothing
                        End Try
                        Try
                            arrValues = regDevice.GetValueNames
                        Catch ex As Exception
                            arrValues = Nothing
                        End Try

                        'Add Values To Combos & get List of current settings for each com port
                        If arrValues IsNot Nothing Then
                            ' Value names under the device-type key are listed first. The default
                            ' value's empty name is skipped by the Length test.
                            For Each szKey As String In arrValues
                                If szKey IsNot Nothing AndAlso szKey.Length > 0 AndAlso arrServicePortsAdded.ContainsKey(szKey) = False Then
                                    cboItem = New CustomControl.ComboBoxExItem
                                    cboItem(1) = szKey
                                    cboItem.ItemData = szKey
                                    objCombo.Items.Add(cboItem)
                                    If szKey.ToLower = szSoftwareToSelect.ToLower Then objCombo.SelectedItemData = szKey
                                    arrServicePortsAdded.Add(szKey, Nothing)
                                End If
                            Next
                        End If

                        'Add Options To Combo
                        If arrDevices IsNot Nothing Then
                            ' Each subkey contributes its DeviceName value, or its own name when
                            ' that value is missing or empty. It is skipped when the resulting
                            ' name is already listed.
                            For Each szKey As String In arrDevices

                                'Open Sub Node
                                Try
                                    regDevSno = regDevice.OpenSubKey(szKey, False)
                                Catch ex As Exception
                                    regDevSno = Nothing
                                End Try
                                If regDevSno IsNot Nothing Then

                                    'Get Device Name
                                    Try
                                        szSno = CStr(regDevSno.GetValue("DeviceName"))
                                    Catch ex As Exception
                                        szSno = String.Empty
                                    End Try
                                    If szSno Is Nothing Then szSno = String.Empty
                                    If szSno.Length = 0 Then szSno = szKey

                                    'Add It
                                    If szSno.Length > 0 AndAlso _
                                       arrServicePortsAdded.ContainsKey(szSno) = False Then
                                        cboItem = New CustomControl.ComboBoxExItem
                                        cboItem(1) = szSno
                                        cboItem.ItemData = szSno
                                        objCombo.Items.Add(cboItem)
                                        If szSno.ToLower = szSoftwareToSelect.ToLower Then objCombo.SelectedItemData = szSno
                                        arrServicePortsAdded.Add(szSno, Nothing)
                                    End If

                                    'Close Key
                                    regDevSno.Close()
                                    regDevSno = Nothing
                                End If
                            Next
                        End If

                        'Close Key
                        regDevice.Close()
                        regDevice = Nothing
                    End If

                End If
            End If
        End If

        'OK - Close Keys
        If regSoftware IsNot Nothing Then
            ' Keys opened inside the scan were already closed there; these are the outer ones.
            ' regOLE is opened only on 64-bit systems.
            regSoftware.Close()
            regSoftware = Nothing
        End If
        If regOLE IsNot Nothing Then
            regOLE.Close()
            regOLE = Nothing
        End If
        If regServiceOPOS IsNot Nothing Then
            regServiceOPOS.Close()
            regServiceOPOS = Nothing
        End If
        If regOLEForRetail IsNot Nothing Then
            regOLEForRetail.Close()
            regOLEForRetail = Nothing
        End If

    End Sub


#End Region

#Region "Printers"
    ''' <summary>
    ''' Writes the character set and reads it back, returning True only when the read-back equals
    ''' iPage. The CharacterSet setter reports no result, so the read-back is the only sign that the
    ''' write took effect.
    ''' </summary>
    Public Function SetCodePage(ByVal iPage As Integer) As Boolean
        Dim iRes As Integer = 0
        Try
            m_objOPOSDevice.CharacterSet = iPage
            iRes = If(m_objOPOSDevice.CharacterSet = iPage, OPOS_SUCCESS, OPOS_ERROR)
        Catch ex As Exception
            iRes = OPOS_ERROR
        End Try
        If iRes = OPOS_SUCCESS Then Return True Else Return False
    End Function

    'Display Logo
    Public Function SendLogo(ByVal szFileName As String, ByVal iBitmapNo As Int32) As Boolean

        Dim iRes As Integer = 0

        ' SetBitmap runs only when cUtilities.FileExists reports the file. Otherwise the result is
        ' -1 and the method returns False without touching the device.
        If cUtilities.FileExists(szFileName) Then
            iRes = m_objOPOSDevice.SetBitmap(szFileName, iBitmapNo)

        Else
            iRes = OPOS_ERROR
        End If

        If iRes = OPOS_SUCCESS Then Return True Else Return False

    End Function

    'Print Bitmap
    Public Function PrintBitmap(ByVal szFileName As String) As Boolean

        Dim iRes As Integer = 0

        ' As in SendLogo, a file that is not reported as existing gives False without calling the
        ' device.
        If cUtilities.FileExists(szFileName) Then

            iRes = m_objOPOSDevice.PrintBitmap(szFileName)

        Else
            iRes = OPOS_ERROR
        End If

        If iRes = OPOS_SUCCESS Then Return True Else Return False

    End Function

    ''' <summary>
    ''' The device type is stamped before opening because Open's claim, enable and setup branches,
    ''' and every later operation's type check, read the stored type rather than Open's argument.
    ''' </summary>
    Public Function OpenPort(ByVal szAppPath As String, ByVal eDeviceType As cOposDevice.eOposDeviceType, ByVal szDeviceName As String) As cOPOSResult

        'Initialize Member Variables
        m_objOPOSDevice.DeviceType = eDeviceType

        'Try To Open It
        Return m_objOPOSDevice.Open(szAppPath, eDeviceType, szDeviceName)

    End Function
    Public Sub RecLineChars(ByVal iWidth As Integer)
        m_objOPOSDevice.RecLineChars(iWidth)
    End Sub


    ''' <summary>
    ''' Builds a string with one character per byte through Chr. Codes 0 to 127 keep their value,
    ''' for example 65 gives "A", while 128 to 255 are mapped through the current thread's ANSI code
    ''' page.
    ''' </summary>
    Private Function ConvertByteArrayToString(ByVal arrBytes As Array) As String
        If arrBytes IsNot Nothing Then
            Dim szRes As String = String.Empty
            For Each oByte As Byte In arrBytes
                szRes &= Chr(oByte)
            Next
            Return szRes
        Else
            Return String.Empty
        End If

    End Function
    Public Function GetScannerData() As cOPOSScannerResult

        Return m_objOPOSDevice.GetScannerData()

    End Function
    Public Function GetMSRData() As cOPOSMSRResult

        Return m_objOPOSDevice.GetMSRData()

    End Function
    ''' <summary>
    ''' True only when the device returns 0. A wrong type, empty text or a missing object all give
    ''' False.
    ''' </summary>
    Public Function DisplayTextAt(ByVal iRow As Integer, ByVal iCol As Integer, ByVal szData As String) As Boolean

        Dim iRes As Integer = m_objOPOSDevice.DisplayTextAt(iRow, iCol, szData)

        If iRes = OPOS_SUCCESS Then Return True Else Return False

    End Function

    ''' <summary>
    ''' The device's Boolean is True on failure. Assigning it to an Integer turns True into -1 and
    ''' False into 0, and this method then maps -1 to False and 0 to True. For example, a successful
    ''' ClearText gives device False, iRes 0, and a True result here.
    ''' </summary>
    Public Function ClearDisplay() As Boolean

        Dim iRes As Integer = m_objOPOSDevice.ClearDisplay

        If iRes Then Return False Else Return True

    End Function

    ''' <summary>
    ''' m_bOK follows ReturnCode, not the drawer state. A closed drawer read without error gives
    ''' m_bOK True and m_bDrawerOpened False. Any failure produces "Unknown OPOS Error -1", because
    ''' the device's DrawerOpened stores only 0 or -1.
    ''' </summary>
    Public Function DrawerOpened() As cOPOSDrawerResult

        'Create Result
        Dim oRes As New cOPOSDrawerResult
        oRes.m_szError = String.Empty
        oRes.m_bOK = False

        'Get Drawer Opened
        oRes.m_bDrawerOpened = m_objOPOSDevice.DrawerOpened

        'Any Errors ?
        If m_objOPOSDevice.ReturnCode = OPOS_SUCCESS Then
            oRes.m_bOK = True
        Else
            oRes.m_szError = OPOSErrorDesc(m_objOPOSDevice.ReturnCode)
        End If

        'Return Result
        Return oRes

    End Function
    ''' <summary>
    ''' A driver error code is described by OPOSErrorDesc: 111 becomes "OPOS FAILURE", while the
    ''' local -1 becomes "Unknown OPOS Error -1".
    ''' </summary>
    Public Function OpenDrawer() As cOPOSDrawerResult

        'Create Result
        Dim oRes As New cOPOSDrawerResult
        oRes.m_szError = String.Empty
        oRes.m_bOK = False
        oRes.m_bDrawerOpened = False

        'Open Drawer
        If m_objOPOSDevice.OpenDrawer = OPOS_SUCCESS Then
            oRes.m_bOK = True
            oRes.m_bDrawerOpened = True
        Else
            oRes.m_szError = OPOSErrorDesc(m_objOPOSDevice.ReturnCode)
        End If

        'Return Result
        Return oRes

    End Function

    ''' <summary>
    ''' Prints iBytesToWrite bytes starting at iOffset; for example, offset 4 and count 3 on a
    ''' 10-byte array prints bytes 4, 5 and 6. Array.Copy throws if the range runs past the array,
    ''' and that exception is not caught here. With a count of 0 or less nothing is printed and iRes
    ''' stays 0, so the result reports OK.
    ''' </summary>
    Public Function PrintNormal(ByVal arrBytes() As Byte, ByVal iOffset As Integer, ByVal iBytesToWrite As Integer) As cOPOSResult

        Dim iRes As Integer = 0
        Dim szData As String = String.Empty

        'Create Result
        Dim oRes As New cOPOSResult
        oRes.m_szError = String.Empty

        'Validate Length
        If iBytesToWrite > 0 Then
            'Create Array
            Dim arrData(iBytesToWrite - 1) As Byte
            Array.Copy(arrBytes, iOffset, arrData, 0, iBytesToWrite)

            'Convert Byte Array To String
            szData = ConvertByteArrayToString(arrData)

            If szData.Length > 0 Then
                'Send It To The Printer
                iRes = m_objOPOSDevice.PrintNormal(szData)
            End If
        End If

        'Return Result
        If iRes = OPOS_SUCCESS Then
            oRes.m_bOK = True
        Else
            ' The error text comes from LastError, which is empty when the failure was a returned
            ' code rather than an exception.
            oRes.m_szError = m_objOPOSDevice.LastError
            oRes.m_bOK = False
        End If

        'Return Result
        Return oRes

    End Function

    ''' <summary>
    ''' Whole-array form. arrBytes must not be Nothing, since its Length is read unguarded. An empty
    ''' array prints nothing and reports OK because iRes starts at 0.
    ''' </summary>
    Public Function PrintNormal(ByVal arrBytes() As Byte) As cOPOSResult

        Dim iRes As Integer = 0
        Dim szData As String = String.Empty

        'Create Result
        Dim oRes As New cOPOSResult
        oRes.m_szError = String.Empty


        'Validate Length
        If arrBytes.Length > 0 Then
            'Convert Byte Array To String
            szData = ConvertByteArrayToString(arrBytes)

            If szData.Length > 0 Then
                'Send It To The Printer
                iRes = m_objOPOSDevice.PrintNormal(szData)
            End If
        End If

        'Return Result
        If iRes = OPOS_SUCCESS Then
            oRes.m_bOK = True
        Else
            oRes.m_szError = m_objOPOSDevice.LastError
            oRes.m_bOK = False
        End If

        'Return Result
        Return oRes

    End Function

#End Region

End Class
