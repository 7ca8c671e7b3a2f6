' Opens the configured input devices and turns what they read into packet events for one keyboard
' instance at a time. The devices are two barcode scanners, a magnetic-stripe reader, a Dallas key
' reader and a proximity reader, each reached over serial, USB HID, OPOS or a driver object. Open
' compares each device record with the stored one and closes and reopens only the groups that
' changed. Each opened group gets one background polling thread, coordinated through its
' cDeviceStream state flag. Every read goes through Instance_OnPacketRecieved to the
' cKeyboardInstance whose GUID is current, which raises it on its form's UI thread.
Imports HoneywellDriver
Imports System.Threading
''' <summary>
''' All device state is Shared, so the whole process has one set of open ports and reader threads.
''' Any number of cKeyboardInstance objects can be registered in m_arrInstances, but only the one
''' named by m_szThisGUIDInstance receives device packets.
''' </summary>
Public Class cKeyboardInput
 ''' <summary>
 ''' Result of cKeyboardInstance.GetClerk. m_objClerk stays Nothing and m_szError holds the message
 ''' when no clerk is found.
 ''' </summary>
 Public Class cGetClerkResult
    Public m_objClerk As cClerkRec
    Public m_szError As String = String.Empty
    ''' <summary>
    ''' Stays "0" unless a clerk is found, when GetClerk replaces it with the clerk's ID as text, so
    ''' callers always get a numeric string.
    ''' </summary>
    Public m_szReturnString As String = "0"
  End Class

  ''' <summary>
  ''' Each device group has one field per transport. Every open routine creates its object only when
  ''' the field is Nothing, and the Close*Ports routines set it back to Nothing, so a Nothing field
  ''' is what lets the next Open rebuild the device.
  ''' </summary>
  Private Shared m_objMagSwipeSerialPort As cSerialPortEx = Nothing
  Private Shared m_objMagSwipeUSBPort As cUSB = Nothing
  Private Shared m_objScanner1USBPort As cUSB = Nothing
  Private Shared m_objScanner2USBPort As cUSB = Nothing
  Private Shared m_objDallasUSBPort As cUSB = Nothing
  Private Shared m_objMagSwipeOPOSPort As cOpos = Nothing
  Private Shared m_objScanner1OPOSPort As cOpos = Nothing
  Private Shared m_objScanner2OPOSPort As cOpos = Nothing
  Private Shared m_objScanner1SerialPort As cSerialPortEx = Nothing
  Private Shared m_objScanner2SerialPort As cSerialPortEx = Nothing
  ''' <summary>
  ''' Declared WithEvents so the Handles clauses at the bottom of the class pick up OnCardRead and
  ''' OnScanBarcode. These devices push data through events rather than through a polling thread.
  ''' </summary>
  Private Shared WithEvents m_objProximityReader As cProximityReaders = Nothing
  Private Shared WithEvents m_objHoneyWellScanner1 As HoneywellDriver.cHoneywellDriver = Nothing
  Private Shared WithEvents m_objHoneyWellScanner2 As HoneywellDriver.cHoneywellDriver = Nothing
  Private Shared m_objDallasSerialPort As cSerialPortEx = Nothing
  Private Shared m_objSharpUPX500Msr As cSharpX500MagReader = Nothing
  Private Shared m_objZonalMSR As cZonalMagReader = Nothing
  Private Shared m_objMicrosComms As cMicrosComms = Nothing
  Private Shared m_objTmxPort As cTimex = Nothing
  ''' <summary>
  ''' One cDeviceStream per device group holds that group's configuration record, its partial-read
  ''' buffer, its last-read value and its thread, plus the state flag that tells its polling loop
  ''' when to stop.
  ''' </summary>
  Private Shared m_objDallasData As New cDeviceStream
  Private Shared m_objProximityData As New cDeviceStream
  Private Shared m_objMSRData As New cDeviceStream
  Private Shared m_objScanner1Data As New cDeviceStream
  Private Shared m_objScanner2Data As New cDeviceStream
  Private Shared m_szAppPath As String = String.Empty
  ''' <summary>
  ''' GUID of the instance that device packets are routed to. OpenInstance sets it to the newest
  ''' instance, and CloseInstance sets it back to the previous one.
  ''' </summary>
  Private Shared m_szThisGUIDInstance As String = String.Empty
  ''' <summary>
  ''' Maps instance GUID to cKeyboardInstance. OpenInstance adds entries, CloseInstance removes
  ''' them, and Close clears the table after closing every instance.
  ''' </summary>
  Private Shared m_arrInstances As New Hashtable
  ''' <summary>
  ''' Reports True when any of the five stored device records has a comms mode other than eNONE.
  ''' Keyboard-mode devices count as well, even though nothing is opened for them. The records are
  ''' the copies Open stores, so the answer reflects the last Open call.
  ''' </summary>
  Public Shared Function HasAnyDeviceComms() As Boolean
    If m_objScanner1Data.m_objExternalDeviceRec.m_eCommsMode <> cExternalDevicesRec.eCommsMode.eNONE Then
      Return True
    End If
    If m_objScanner2Data.m_objExternalDeviceRec.m_eCommsMode <> cExternalDevicesRec.eCommsMode.eNONE Then
      Return True
    End If
    If m_objDallasData.m_objExternalDeviceRec.m_eCommsMode <> cExternalDevicesRec.eCommsMode.eNONE Then
      Return True
    End If
    If m_objMSRData.m_objExternalDeviceRec.m_eCommsMode <> cExternalDevicesRec.eCommsMode.eNONE Then
      Return True
    End If
    If m_objProximityData.m_objExternalDeviceRec.m_eCommsMode <> cExternalDevicesRec.eCommsMode.eNONE Then
      Return True
    End If
    Return False
  End Function

  ''' <summary>
  ''' Creates the comms object only when none exists, so a repeat call while open returns True
  ''' without touching the port. On a failed open, CloseMagSwipePorts sets m_objMicrosComms back to
  ''' Nothing, so the next Open call tries again.
  ''' </summary>
  Private Shared Function OpenMicrosWS6MSR(ByRef szError As String) As Boolean
    If szError Is Nothing = False Then
      szError = String.Empty
    Else
      szError = String.Empty
    End If
    If m_objMicrosComms Is Nothing = True Then
      m_objMicrosComms = New cMicrosComms
      Dim objMicrosResult As cMicrosComms.cOpenResult

      ' The error text comes back on the result object, not through szError, so it is copied
      ' across below when the open fails.
      objMicrosResult = m_objMicrosComms.Open(m_szAppPath, True)
      If objMicrosResult.m_bError = False Then
        If m_objMSRData.m_objThread Is Nothing = True Then
          ' The thread field works as the "already started" guard. It stays set until
          ' CloseMagSwipePorts clears it, so repeated opens never start a second MSR thread.
          m_objMSRData.m_objThread = New Thread(AddressOf MicrosMSRReadThread)
          m_objMSRData.m_objThread.Name = "MicrosMSRReadThread"
          m_objMSRData.m_objThread.Start()
        End If
        Return True
      Else
        szError = objMicrosResult.m_szError
        ' Passes False so the close waits for any running MSR thread to stop before the ports are
        ' released.
        CloseMagSwipePorts(False)
        Return False
      End If
    Else
      Return True
    End If
  End Function

  ''' <summary>
  ''' Same pattern as OpenMicrosWS6MSR, except that OpenReader writes any error straight into the
  ''' caller's szError through ByRef. Failure closes the MSR group so the reader object is cleared.
  ''' </summary>
  Private Shared Function OpenZonali700oMSR(ByRef szError As String) As Boolean
    If szError Is Nothing = False Then
      szError = String.Empty
    Else
      szError = String.Empty
    End If
    If m_objZonalMSR Is Nothing = True Then
      m_objZonalMSR = New cZonalMagReader(m_szAppPath)
      If m_objZonalMSR.OpenReader(szError) = True Then
        If m_objMSRData.m_objThread Is Nothing = True Then
          m_objMSRData.m_objThread = New Thread(AddressOf ZonalReadThread)
          m_objMSRData.m_objThread.Name = "ZonalMSRReadThread"
          m_objMSRData.m_objThread.Start()
        End If
        Return True
      Else
        CloseMagSwipePorts(False)
        Return False
      End If
    Else
      Return True
    End If
  End Function

  ''' <summary>
  ''' The 3 passed to OpenReader is forwarded unchanged. On success a UPX500MSRReadThread starts,
  ''' unless an MSR thread is already recorded.
  ''' </summary>
  Private Shared Function OpenUPX500Msr(ByRef szError As String) As Boolean
    If szError Is Nothing = False Then
      szError = String.Empty
    Else
      szError = String.Empty
    End If
    If m_objSharpUPX500Msr Is Nothing = True Then
      m_objSharpUPX500Msr = New cSharpX500MagReader
      If m_objSharpUPX500Msr.OpenReader(3, szError) = True Then
        If m_objMSRData.m_objThread Is Nothing = True Then
          m_objMSRData.m_objThread = New Thread(AddressOf UPX500MSRReadThread)
          m_objMSRData.m_objThread.Name = "UPX500MSRReadThread"
          m_objMSRData.m_objThread.Start()
        End If
        Return True
      Else
        CloseMagSwipePorts(False)
        Return False
      End If
    Else
      Return True
    End If
  End Function

  ''' <summary>
  ''' Probes the reader once through the native call before starting the poller. The open succeeds
  ''' only when that call returns 0 without throwing.
  ''' </summary>
  Private Shared Function OpenSharp_UPX500_DallasReader(ByRef szError As String) As Boolean
    Dim iResult As Integer
    Dim lClerkID As Long
    Dim cClerkRFID As Byte

    If szError Is Nothing = False Then
      szError = String.Empty
    Else
      szError = String.Empty
    End If
    Try
      ' A throwing native call leaves iResult at its default of 0, so the error text check below
      ' is what turns an exception into failure.
      iResult = NativeMethods.GetContactLessClerkKey_UPX500(cClerkRFID, lClerkID)
    Catch ex As Exception
      szError = ex.Message
    End Try
    ' Seeds the last-read value with the key present at open time. The poller then reports only
    ' changes, so a key already in place when the port opens raises no event.
    m_objDallasData.m_szLastRead = String.Empty
    If szError.Length > 0 Then
      iResult = -1
    Else
      m_objDallasData.m_szLastRead = lClerkID.ToString
    End If
    If iResult = 0 Then
      If m_objDallasData.m_objThread Is Nothing = True Then
        m_objDallasData.m_objThread = New Thread(AddressOf DallasReadThread_UPX500)
        m_objDallasData.m_objThread.Name = "DallasReadThread_UPX500"
        m_objDallasData.m_objThread.Start()
      End If
      Return True
    Else
      ' Covers a non-zero native result without an exception. In that case the caller still gets a
      ' message rather than an empty error.
      If szError.Length = 0 Then
        szError = "Unable To Read UPX500 Reader"
      End If
      Return False
    End If
  End Function

  ''' <summary>
  ''' Returns the port result so Open can derive m_bPortOpened and m_szOpenError from it. Every
  ''' attempt is logged under eTmxPort, including the thread start.
  ''' </summary>
  Private Shared Function OpenTmxPort() As cTimex.cOpenPortResult
    Dim objResult As cTimex.cOpenPortResult = Nothing
    Dim bOpenedOK As Boolean

    If m_objTmxPort Is Nothing = True Then
      m_objTmxPort = New cTimex
      objResult = m_objTmxPort.OpenPort()
      cLog.Log(m_szAppPath, cLog.eLogType.eTmxPort, "In OpenTmxPort Result Error = " & CStr(objResult.m_bError) & " Port = " & CStr(objResult.m_iPortNum) & " Type = " & CStr(objResult.m_iPortType) & " Error = " & objResult.m_szError & " Serial = " & objResult.m_szSerialNo)
      ' The reader thread is started only when the port opened without error. An exception while
      ' starting it is logged but not reported in the result.
      bOpenedOK = objResult.m_bError = False
      If bOpenedOK = True Then
        If m_objDallasData.m_objThread Is Nothing = True Then
          cLog.Log(m_szAppPath, cLog.eLogType.eTmxPort, "In OpenTmxPort StartThread")
          m_objDallasData.m_objThread = New Thread(AddressOf TmxDallasSerialReadThread)
          m_objDallasData.m_objThread.Name = "TmxDallasSerialReadThread"
          Try
            m_objDallasData.m_objThread.Start()
          Catch ex As Exception
            cLog.Log(m_szAppPath, cLog.eLogType.eTmxPort, "In OpenTmxPort Exception Starting Thread: " & ex.Message)
          End Try
        End If
      End If
    Else
      cLog.Log(m_szAppPath, cLog.eLogType.eTmxPort, "In OpenTmxPort Already Open")
      ' When the port object already exists, a fresh result with an empty error is returned and
      ' the existing thread keeps running.
      objResult = New cTimex.cOpenPortResult
      objResult.m_szError = String.Empty
    End If
    Return objResult
  End Function

  ''' <summary>
  ''' Unlike the UPX500 variant, the native return code is ignored here. Only an exception makes the
  ''' open fail, and the ID read at open time seeds m_szLastRead so it is not reported again.
  ''' </summary>
  Private Shared Function OpenSharp_UPV5500_DallasReader(ByRef szError As String) As Boolean
    Dim lClerkID As Long
    Dim cClerkRFID As Byte

    If szError Is Nothing = False Then
      szError = String.Empty
    Else
      szError = String.Empty
    End If
    Try
      NativeMethods.GetContactLessClerkKey_UPV5500(cClerkRFID, lClerkID)
    Catch ex As Exception
      szError = ex.Message
    End Try
    m_objDallasData.m_szLastRead = String.Empty
    If szError.Length = 0 Then
      m_objDallasData.m_szLastRead = lClerkID.ToString
    End If
    If szError.Length = 0 Then
      If m_objDallasData.m_objThread Is Nothing = True Then
        m_objDallasData.m_objThread = New Thread(AddressOf DallasReadThread_UPV5500)
        m_objDallasData.m_objThread.Name = "DallasReadThread_UPV5500"
        m_objDallasData.m_objThread.Start()
      End If
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' Polls the contactless reader about every 230 ms. It raises an event only when the ID read
  ''' differs from the last one, so a key left on the reader produces one event, not one every poll.
  ''' </summary>
  Private Shared Sub DallasReadThread_UPV5500()
    Dim iResult As Integer
    Dim lClerkID As Long
    Dim cClerkRFID As Byte

    m_objDallasData.m_eThreadState = cDeviceStream.eThreadState.eActive
    m_objDallasData.m_szStreamData = String.Empty
    Try
      While m_objDallasData.m_eThreadState = cDeviceStream.eThreadState.eActive
        Try
          ' A throwing call is turned into -1 so that poll is skipped rather than ending the
          ' thread.
          iResult = NativeMethods.GetContactLessClerkKey_UPV5500(cClerkRFID, lClerkID)
        Catch ex As Exception
          iResult = -1
        End Try
        ' An ID of 0 is ignored entirely. IDs 1 and below that get past this check raise a key-off
        ' event, and larger IDs raise key-on with the ID as decimal text. For example, 4711
        ' becomes "4711".
        If iResult = 0 AndAlso lClerkID <> 0 Then
          If lClerkID.ToString <> m_objDallasData.m_szLastRead Then
            If lClerkID <= 1 Then
              Instance_OnPacketRecieved(cKeyboardWedge.ReaderTypes.eDallasKeyOff, String.Empty, String.Empty, String.Empty)
            Else
              Instance_OnPacketRecieved(cKeyboardWedge.ReaderTypes.eDallasKeyOn, lClerkID.ToString, String.Empty, String.Empty)
            End If
            ' Records the reported value so that the same ID read again on the next poll is
            ' suppressed.
            m_objDallasData.m_szLastRead = lClerkID.ToString
          End If
        End If
        Thread.Sleep(230)
      End While
    Catch ex As Exception
      m_objDallasData.m_szLastRead = String.Empty
      m_objDallasData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    Finally
      m_objDallasData.m_szLastRead = String.Empty
      m_objDallasData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    End Try
    m_objDallasData.m_szLastRead = String.Empty
    m_objDallasData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
  End Sub

  ''' <summary>
  ''' Common delivery path for every reader thread and driver event. It builds
  ''' PacketRecievedEventArgs from the swipe type and up to three tracks, and passes them only to
  ''' the current instance.
  ''' </summary>
  Private Shared Sub Instance_OnPacketRecieved(ByVal eSwipeType As cKeyboardWedge.ReaderTypes, _
                                               ByVal szTrack1Data As String, _
                                               ByVal szTrack2Data As String, _
                                               ByVal szTrack3Data As String)
    Dim objInstance As cKeyboardInstance

    ' If the current GUID is not registered (before any OpenInstance, or after Close cleared the
    ' table), the packet is dropped silently.
    If m_arrInstances.ContainsKey(m_szThisGUIDInstance) = True Then
      objInstance = CType(m_arrInstances.Item(m_szThisGUIDInstance), cKeyboardInstance)
      If objInstance Is Nothing = False Then
        ' Runs on the reader's own thread. SafeRaiseEventOnPacketRecieved marshals to the
        ' instance's form with a blocking Invoke, so the reader does not poll again until the
        ' handler returns.
        objInstance.SafeRaiseEventOnPacketRecieved(Nothing, New cKeyboardInput.PacketRecievedEventArgs(eSwipeType, szTrack1Data, szTrack2Data, szTrack3Data))
        Return
      End If
    End If
  End Sub

  ''' <summary>
  ''' Same polling and change detection as DallasReadThread_UPV5500, driven by the UPX500 native
  ''' call. On exit this version resets only the thread state and keeps m_szLastRead.
  ''' </summary>
  Private Shared Sub DallasReadThread_UPX500()
    Dim iResult As Integer
    Dim lClerkID As Long
    Dim cClerkRFID As Byte

    m_objDallasData.m_eThreadState = cDeviceStream.eThreadState.eActive
    m_objDallasData.m_szStreamData = String.Empty
    Try
      While m_objDallasData.m_eThreadState = cDeviceStream.eThreadState.eActive
        Try
          iResult = NativeMethods.GetContactLessClerkKey_UPX500(cClerkRFID, lClerkID)
        Catch ex As Exception
          iResult = -1
        End Try
        If iResult = 0 AndAlso lClerkID <> 0 Then
          If lClerkID.ToString <> m_objDallasData.m_szLastRead Then
            If lClerkID <= 1 Then
              Instance_OnPacketRecieved(cKeyboardWedge.ReaderTypes.eDallasKeyOff, String.Empty, String.Empty, String.Empty)
            Else
              Instance_OnPacketRecieved(cKeyboardWedge.ReaderTypes.eDallasKeyOn, lClerkID.ToString, String.Empty, String.Empty)
            End If
            m_objDallasData.m_szLastRead = lClerkID.ToString
          End If
        End If
        Thread.Sleep(230)
      End While
    Catch ex As Exception
      m_objDallasData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    Finally
      m_objDallasData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    End Try
    m_objDallasData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
  End Sub

  ''' <summary>
  ''' Reads MSR data through the comms object. It polls again immediately after a successful card
  ''' read and sleeps 230 ms only when there was nothing to read.
  ''' </summary>
  Private Shared Sub MicrosMSRReadThread()
    Dim objMSRData As cMicrosComms.cReadMSRResult

    m_objMSRData.m_eThreadState = cDeviceStream.eThreadState.eActive
    m_objMSRData.m_szStreamData = String.Empty
    Try
      While m_objMSRData.m_eThreadState = cDeviceStream.eThreadState.eActive
        ' The loop also ends when the comms object is cleared or its port reports closed, so
        ' closing the port stops the thread without waiting for the state flag.
        If m_objMicrosComms Is Nothing = True OrElse m_objMicrosComms.PortOpen = False Then
          Exit While
        End If
        Try
          objMSRData = m_objMicrosComms.ReadMSR
          If objMSRData.m_bOK = True Then
            ' Beeps before the packet is raised, so the beep is heard even when no instance is
            ' listening. The three track strings are taken from indexes 0 to 2 of the result.
            CustomControl.Sounds.DoBeep(1000, 100, True)
            Instance_OnPacketRecieved(cKeyboardWedge.ReaderTypes.eMagCard, objMSRData.m_arrTrackData(0), objMSRData.m_arrTrackData(1), objMSRData.m_arrTrackData(2))
          Else
            Thread.Sleep(230)
          End If
        Catch ex As ThreadAbortException
          m_objMSRData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
        Catch ex As Exception
          ' Any other read error is absorbed with a pause so that a faulty read does not end the
          ' thread.
          Thread.Sleep(230)
        End Try
      End While
    Catch ex As Exception
      m_objMSRData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    Finally
      m_objMSRData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    End Try
    m_objMSRData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
  End Sub

  ''' <summary>
  ''' Polls the reader about every 230 ms, beeping and raising a mag-card packet whenever ReadTracks
  ''' reports data. Read exceptions are swallowed so that the polling continues.
  ''' </summary>
  Private Shared Sub ZonalReadThread()
    Dim objResult As cZonalMagReader.cTrackResult
    Dim objDevice As cZonalMagReader

    m_objMSRData.m_eThreadState = cDeviceStream.eThreadState.eActive
    m_objMSRData.m_szStreamData = String.Empty
    Try
      While m_objMSRData.m_eThreadState = cDeviceStream.eThreadState.eActive
        Try
          ' Takes a local copy of the shared reference, so the null check and the ReadTracks call
          ' below act on the same object even if CloseMagSwipePorts clears the field.
          objDevice = m_objZonalMSR
        Catch ex As Exception
          objDevice = Nothing
        End Try
        If objDevice Is Nothing = True Then
          Exit While
        End If
        Try
          objResult = objDevice.ReadTracks
          If objResult.HasData Then
            CustomControl.Sounds.DoBeep(1000, 100, True)
            Instance_OnPacketRecieved(cKeyboardWedge.ReaderTypes.eMagCard, objResult.m_arrTrackData(0), objResult.m_arrTrackData(1), objResult.m_arrTrackData(2))
          End If
        Catch ex As Exception
        End Try
        Thread.Sleep(230)
      End While
    Catch ex As Exception
      m_objMSRData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    Finally
      m_objMSRData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    End Try
    m_objMSRData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
  End Sub

  ''' <summary>
  ''' Same loop as ZonalReadThread for the UPX500 MSR. Each track's text comes from the m_szData
  ''' member of the track entries 0 to 2.
  ''' </summary>
  Private Shared Sub UPX500MSRReadThread()
    Dim objResult As cSharpX500MagReader.cTrackResult
    Dim objDevice As cSharpX500MagReader

    m_objMSRData.m_eThreadState = cDeviceStream.eThreadState.eActive
    m_objMSRData.m_szStreamData = String.Empty
    Try
      While m_objMSRData.m_eThreadState = cDeviceStream.eThreadState.eActive
        Try
          objDevice = m_objSharpUPX500Msr
        Catch ex As Exception
          objDevice = Nothing
        End Try
        If objDevice Is Nothing = True Then
          Exit While
        End If
        Try
          objResult = m_objSharpUPX500Msr.ReadTracks
          If objResult.m_bHasData = True Then
            CustomControl.Sounds.DoBeep(1000, 100, True)
            Instance_OnPacketRecieved(cKeyboardWedge.ReaderTypes.eMagCard, objResult.m_arrTrackData(0).m_szData, objResult.m_arrTrackData(1).m_szData, objResult.m_arrTrackData(2).m_szData)
          End If
        Catch ex As Exception
        End Try
        Thread.Sleep(230)
      End While
    Catch ex As Exception
      m_objMSRData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    Finally
      m_objMSRData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    End Try
    m_objMSRData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
  End Sub

  ''' <summary>
  ''' Polls the OPOS scanner for scan data. A successful read triggers an immediate re-poll, and an
  ''' empty read pauses 200 ms. Unlike the serial and USB paths, an exception here is not caught
  ''' inside the loop, so it ends the thread.
  ''' </summary>
  Private Shared Sub Scanner1OPOSReadThread()
    Dim objData As cOpos.cOPOSScannerResult

    m_objScanner1Data.m_eThreadState = cDeviceStream.eThreadState.eActive
    m_objScanner1Data.m_szStreamData = String.Empty
    Try
      While m_objScanner1Data.m_eThreadState = cDeviceStream.eThreadState.eActive
        If m_objScanner1OPOSPort Is Nothing = True Then
          Exit While
        End If
        objData = m_objScanner1OPOSPort.GetScannerData
        If objData.m_bOK = True Then
          ' Barcode text goes in the first track slot, and the other two tracks are empty, as on
          ' every scanner path.
          Instance_OnPacketRecieved(cKeyboardWedge.ReaderTypes.eScanner, objData.m_szData, String.Empty, String.Empty)
        Else
          Thread.Sleep(200)
        End If
      End While
    Catch ex As Exception
      m_objScanner1Data.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    Finally
      m_objScanner1Data.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    End Try
    m_objScanner1Data.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
  End Sub

  ''' <summary>
  ''' Copy of Scanner1OPOSReadThread bound to the second scanner's port and stream.
  ''' </summary>
  Private Shared Sub Scanner2OPOSReadThread()
    Dim objData As cOpos.cOPOSScannerResult

    m_objScanner2Data.m_eThreadState = cDeviceStream.eThreadState.eActive
    m_objScanner2Data.m_szStreamData = String.Empty
    Try
      While m_objScanner2Data.m_eThreadState = cDeviceStream.eThreadState.eActive
        If m_objScanner2OPOSPort Is Nothing = True Then
          Exit While
        End If
        objData = m_objScanner2OPOSPort.GetScannerData
        If objData.m_bOK = True Then
          Instance_OnPacketRecieved(cKeyboardWedge.ReaderTypes.eScanner, objData.m_szData, String.Empty, String.Empty)
        Else
          Thread.Sleep(200)
        End If
      End While
    Catch ex As Exception
      m_objScanner2Data.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    Finally
      m_objScanner2Data.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    End Try
    m_objScanner2Data.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
  End Sub

  ''' <summary>
  ''' Same polling loop as the OPOS scanner threads, but raises mag-card packets carrying the three
  ''' track strings from GetMSRData.
  ''' </summary>
  Private Shared Sub MSROPOSReadThread()
    Dim objData As cOpos.cOPOSMSRResult

    m_objMSRData.m_eThreadState = cDeviceStream.eThreadState.eActive
    m_objMSRData.m_szStreamData = String.Empty
    Try
      While m_objMSRData.m_eThreadState = cDeviceStream.eThreadState.eActive
        If m_objMagSwipeOPOSPort Is Nothing = True Then
          Exit While
        End If
        objData = m_objMagSwipeOPOSPort.GetMSRData
        If objData.m_bOK = True Then
          Instance_OnPacketRecieved(cKeyboardWedge.ReaderTypes.eMagCard, objData.m_szTrack1, objData.m_szTrack2, objData.m_szTrack3)
        Else
          Thread.Sleep(200)
        End If
      End While
    Catch ex As Exception
      m_objMSRData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    Finally
      m_objMSRData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    End Try
    m_objMSRData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
  End Sub

  ''' <summary>
  ''' Collects raw serial bytes until the line goes quiet, then hands the whole block to the current
  ''' instance's keyboard wedge for parsing. No packet is built here, unlike the other MSR paths.
  ''' </summary>
  Private Shared Sub MSRSerialReadThread()
    Dim arrData() As Byte
    Dim iBytesLeft As Integer
    Dim iBytesRead As Integer

    m_objMSRData.m_eThreadState = cDeviceStream.eThreadState.eActive
    m_objMSRData.m_szStreamData = String.Empty
    ' Flushing before the loop discards anything left in the buffer from before the thread
    ' started, so the first swipe is not joined to stale bytes.
    FlushMagSwipeSerialBuffer()
    Try
      While m_objMSRData.m_eThreadState = cDeviceStream.eThreadState.eActive
        If m_objMagSwipeSerialPort Is Nothing = True Then
          Exit While
        End If
        Try
          ' A failed BytesToRead is turned into -1, which drops through to the idle branch instead
          ' of ending the thread.
          iBytesLeft = m_objMagSwipeSerialPort.BytesToRead
        Catch ex As Exception
          iBytesLeft = -1
        End Try
        If iBytesLeft > 0 Then
          ' The buffer is sized to exactly the bytes reported waiting. For example, 37 waiting
          ' bytes give an array with indexes 0 to 36.
          ReDim arrData(iBytesLeft - 1)
          Try
            iBytesRead = m_objMagSwipeSerialPort.Read(arrData, 0, arrData.Length)
          Catch ex As Exception
            iBytesRead = 0
          End Try
          If iBytesRead > 0 Then
            ' Appends the whole decoded array, then waits 80 ms so the rest of a swipe can arrive.
            ' A swipe delivered in several bursts therefore ends up in one stream.
            m_objMSRData.m_szStreamData &= ConvertByteArrayToString(arrData)
            Thread.Sleep(80)
          End If
        Else
          ' An empty poll after data has been collected marks the end of a swipe. This quiet gap
          ' is the only packet boundary on this path.
          If m_objMSRData.m_szStreamData.Length > 0 Then
            If m_arrInstances.ContainsKey(m_szThisGUIDInstance) = True Then
              Dim objInstance As cKeyboardInstance = CType(m_arrInstances.Item(m_szThisGUIDInstance), cKeyboardInstance)

              If objInstance Is Nothing = False Then
                ' The two flags are passed to the wedge as "do not clear if unhandled" and "from
                ' serial". Nothing is sent if no instance is current, but the buffer is still
                ' flushed and cleared below.
                objInstance.ProcessStream(m_objMSRData.m_szStreamData, False, True)
              End If
            End If
            ' The flush sleeps 200 ms and discards any trailing bytes, so any extra bytes arriving
            ' just after the swipe are dropped rather than starting a new stream.
            FlushMagSwipeSerialBuffer()
            m_objMSRData.m_szStreamData = String.Empty
          Else
            Thread.Sleep(230) 'i think using sleeps in these sort of loops may lead to problems
          End If
        End If
      End While
    Catch ex As Exception
      m_objMSRData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    Finally
      m_objMSRData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    End Try
    m_objMSRData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
  End Sub

  ''' <summary>
  ''' Reads HID reports from the USB card reader every 250 ms and raises a mag-card packet for each
  ''' report that carries data. The loop gives up when the port loses its handle or a read fails.
  ''' </summary>
  Private Shared Sub MSRUSBReadThread()
    Dim objInputReport As cUSB.cMSRData

    m_objMSRData.m_eThreadState = cDeviceStream.eThreadState.eActive
    m_objMSRData.m_szStreamData = String.Empty
    Try
      While m_objMSRData.m_eThreadState = cDeviceStream.eThreadState.eActive
        If m_objMagSwipeUSBPort Is Nothing = True Then
          Exit While
        End If
        Try
          objInputReport = m_objMagSwipeUSBPort.ReadHIDData
        Catch ex As Exception
          objInputReport = Nothing
        End Try
        ' A throwing read is turned into Nothing above, which ends the thread here, so a USB read
        ' exception stops this poller for good.
        If objInputReport Is Nothing = True Then
          Exit While
        End If
        ' eNOHandle ends the thread, eNoError with a non-zero byte count raises the three track
        ' strings, and every other error code is ignored until the next poll.
        Select Case objInputReport.m_eError
          Case cUSB.enumError.eNOHandle
            Exit While
          Case cUSB.enumError.eNoError
            If objInputReport.TotalBytes > 0 Then
              Instance_OnPacketRecieved(cKeyboardWedge.ReaderTypes.eMagCard, objInputReport.m_szTk1MDataStr, objInputReport.m_szTk2MDataStr, objInputReport.m_szTk3MDataStr)
            End If
          Case Else
        End Select
        Thread.Sleep(250)
      End While
    Catch ex As Exception
      m_objMSRData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    Finally
      m_objMSRData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    End Try
    m_objMSRData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
  End Sub

  ''' <summary>
  ''' Turns a raw key buffer into upper-case hex text of the bytes before the last run of zero
  ''' bytes. For {&amp;H12,&amp;H34,&amp;H00,&amp;H56,&amp;H00,&amp;H00} the zero run at index 4
  ''' wins, giving "12340056".
  ''' </summary>
  Private Shared Function MakeDallasString(ByVal arrData() As Byte) As String
    Dim iTerminatorPos As Integer
    Dim szVal As String = String.Empty
    Dim bFoundZero As Boolean = False
    Dim arrTemp() As Byte

    If arrData Is Nothing = False AndAlso arrData.Length > 0 Then
      ' Each non-zero byte clears bFoundZero, and only the first zero after it records its
      ' position. iTerminatorPos therefore ends as the start of the final zero run, and stays 0
      ' when the buffer has no zero at all.
      For iCount As Integer = 0 To arrData.Length - 1
        If arrData(iCount) = 0 Then
          If bFoundZero = False Then
            iTerminatorPos = iCount
            bFoundZero = True
          End If
        Else
          bFoundZero = False
        End If
      Next
      ' A terminator at index 0 or 1 yields an empty string, as does a buffer with no zero byte.
      ' An empty string makes DallasUSBReadThread raise key-off.
      If iTerminatorPos > 1 Then
        ReDim arrTemp(iTerminatorPos - 1)
        Array.Copy(arrData, 0, arrTemp, 0, iTerminatorPos)
        For Each b As Byte In arrTemp
          ' Conversion.Hex drops leading zeros, so PadLeft keeps every byte two characters wide. A
          ' byte of 5 becomes "05", not "5".
          szVal &= Conversion.Hex(b).ToString.PadLeft(2, "0"c)
        Next
      End If
    End If
    Return szVal
  End Function

  ''' <summary>
  ''' Reads key data from the USB Dallas port, reopening it whenever it reports closed. Each buffer
  ''' read is converted with MakeDallasString and raised as key-on, or as key-off when the text is
  ''' empty.
  ''' </summary>
  Private Shared Sub DallasUSBReadThread()
    Dim arrData() As Byte
    Dim szKey As String = String.Empty

    m_objDallasData.m_eThreadState = cDeviceStream.eThreadState.eActive
    m_objDallasData.m_szStreamData = String.Empty
    arrData = Nothing
    Try
      While m_objDallasData.m_eThreadState = cDeviceStream.eThreadState.eActive
        If m_objDallasUSBPort Is Nothing = True Then
          Exit While
        End If
        ' Reopen is retried on every pass while the device is closed, so a reader that is
        ' unplugged and plugged back in is picked up again. There is no sleep in this loop.
        If m_objDallasUSBPort.IsOpen = False Then
          m_objDallasUSBPort.Reopen()
        End If
        If m_objDallasUSBPort.IsOpen = True Then
          arrData = m_objDallasUSBPort.GetData
        Else
          arrData = Nothing
        End If
        If arrData Is Nothing = False Then
          szKey = MakeDallasString(arrData)
          If szKey.Length > 0 Then
            Instance_OnPacketRecieved(cKeyboardWedge.ReaderTypes.eDallasKeyOn, szKey, String.Empty, String.Empty)
          Else
            Instance_OnPacketRecieved(cKeyboardWedge.ReaderTypes.eDallasKeyOff, szKey, String.Empty, String.Empty)
          End If
          ' Flushes after every buffer handled so the next GetData returns a new reading rather
          ' than the same one again.
          m_objDallasUSBPort.Flush()
        End If
      End While
    Catch ex As Exception
      m_objDallasData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    Finally
      m_objDallasData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    End Try
    m_objDallasData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
  End Sub

  ''' <summary>
  ''' Keeps one asynchronous HID read pending on the scanner and collects finished reports.
  ''' Non-empty report text is raised as a scanner packet, and a pause of 250 ms follows only when
  ''' no report was ready.
  ''' </summary>
  Private Shared Sub Scanner1USBReadThread()
    Dim objInputReport As cUSB.InputReport

    m_objScanner1Data.m_eThreadState = cDeviceStream.eThreadState.eActive
    m_objScanner1Data.m_szStreamData = String.Empty
    Try
      While m_objScanner1Data.m_eThreadState = cDeviceStream.eThreadState.eActive
        If m_objScanner1USBPort Is Nothing = True Then
          Exit While
        End If
        ' Reopen is tried on every pass while closed. Reads resume once the device is back.
        If m_objScanner1USBPort.IsOpen = False Then
          m_objScanner1USBPort.Reopen()
        End If
        If m_objScanner1USBPort.IsOpen = True Then
          ' A new asynchronous read is started only when none is pending, so the device never has
          ' two reads queued at once.
          If m_objScanner1USBPort.ReadOperationPending = False Then
            m_objScanner1USBPort.BeginAsyncRead()
          End If
          ' Unlike Scanner2USBReadThread, an exception from GetReport is not caught here, so it
          ' ends the thread through the outer Catch.
          objInputReport = m_objScanner1USBPort.GetReport
        Else
          objInputReport = Nothing
        End If
        If objInputReport Is Nothing = False Then
          If objInputReport.StringData.Length > 0 Then
            Instance_OnPacketRecieved(cKeyboardWedge.ReaderTypes.eScanner, objInputReport.StringData, String.Empty, String.Empty)
          End If
        Else
          Thread.Sleep(250)
        End If
      End While
    Catch ex As Exception
      m_objScanner1Data.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    Finally
      m_objScanner1Data.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    End Try
    m_objScanner1Data.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
  End Sub

  ''' <summary>
  ''' Same loop as Scanner1USBReadThread on the second scanner. Here a GetReport exception is turned
  ''' into Nothing and treated as an idle poll.
  ''' </summary>
  Private Shared Sub Scanner2USBReadThread()
    Dim objInputReport As cUSB.InputReport

    m_objScanner2Data.m_eThreadState = cDeviceStream.eThreadState.eActive
    m_objScanner2Data.m_szStreamData = String.Empty
    Try
      While m_objScanner2Data.m_eThreadState = cDeviceStream.eThreadState.eActive
        If m_objScanner2USBPort Is Nothing = True Then
          Exit While
        End If
        If m_objScanner2USBPort.IsOpen = False Then
          m_objScanner2USBPort.Reopen()
        End If
        If m_objScanner2USBPort.IsOpen = True Then
          If m_objScanner2USBPort.ReadOperationPending = False Then
            m_objScanner2USBPort.BeginAsyncRead()
          End If
          Try
            objInputReport = m_objScanner2USBPort.GetReport
          Catch ex As Exception
            objInputReport = Nothing
          End Try
        Else
          objInputReport = Nothing
        End If
        If objInputReport Is Nothing = False Then
          If objInputReport.StringData.Length > 0 Then
            Instance_OnPacketRecieved(cKeyboardWedge.ReaderTypes.eScanner, objInputReport.StringData, String.Empty, String.Empty)
          End If
        Else
          Thread.Sleep(250)
        End If
      End While
    Catch ex As Exception
      m_objScanner2Data.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    Finally
      m_objScanner2Data.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    End Try
    m_objScanner2Data.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
  End Sub

  ''' <summary>
  ''' Collects serial scanner bytes until the line goes quiet, then strips CR and LF and raises the
  ''' text as a scanner packet. A stream "12345\r\n" is raised as "12345".
  ''' </summary>
  Private Shared Sub Scanner1SerialReadThread()
    Dim iResult As Integer
    Dim iBytesLeft As Integer
    Dim arrBytes() As Byte

    m_objScanner1Data.m_eThreadState = cDeviceStream.eThreadState.eActive
    m_objScanner1Data.m_szStreamData = String.Empty
    ' Flushing first drops any bytes left over from before the port was handed to this thread.
    FlushScanner1SerialBuffer()
    Try
      While m_objScanner1Data.m_eThreadState = cDeviceStream.eThreadState.eActive
        If m_objScanner1SerialPort Is Nothing = True Then
          Exit While
        End If
        Try
          iBytesLeft = m_objScanner1SerialPort.BytesToRead
        Catch ex As Exception
          iBytesLeft = -1
        End Try
        If iBytesLeft > 0 Then
          ReDim arrBytes(iBytesLeft - 1)
          Try
            iResult = m_objScanner1SerialPort.Read(arrBytes, 0, arrBytes.Length)
          Catch ex As Exception
            iResult = 0
          End Try
          If iResult > 0 Then
            m_objScanner1Data.m_szStreamData &= ConvertByteArrayToString(arrBytes)
            ' The 80 ms pause lets the remaining bytes of a barcode arrive, so the next poll
            ' appends them to the same stream rather than treating a short gap as the end of the
            ' scan.
            Thread.Sleep(80)
          End If
        Else
          ' An empty poll with data already collected ends the barcode. Each scan is logged under
          ' eSerialLog before it is dispatched.
          If m_objScanner1Data.m_szStreamData.Length > 0 Then
            cLog.Log(m_szAppPath, cLog.eLogType.eSerialLog, "Processing String = " & m_objScanner1Data.m_szStreamData)
            If m_objScanner1Data.m_szStreamData Is Nothing = False AndAlso m_objScanner1Data.m_szStreamData.Length > 0 Then
              ' Removing both line endings means a scanner set to send CR, LF or CRLF produces the
              ' same barcode text.
              m_objScanner1Data.m_szStreamData = m_objScanner1Data.m_szStreamData.Replace(vbLf, "")
              m_objScanner1Data.m_szStreamData = m_objScanner1Data.m_szStreamData.Replace(vbCr, "")
              Instance_OnPacketRecieved(cKeyboardWedge.ReaderTypes.eScanner, m_objScanner1Data.m_szStreamData, String.Empty, String.Empty)
            End If
            ' The 200 ms flush discards anything that arrived after the quiet gap, so data
            ' following a scan this closely is lost rather than starting a new scan.
            FlushScanner1SerialBuffer()
            m_objScanner1Data.m_szStreamData = String.Empty
          Else
            Thread.Sleep(230)
          End If
        End If
      End While
    Catch ex As Exception
      m_objScanner1Data.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    Finally
      m_objScanner1Data.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    End Try
    m_objScanner1Data.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
  End Sub

  ''' <summary>
  ''' Copy of Scanner1SerialReadThread for the second scanner, without the logging step.
  ''' </summary>
  Private Shared Sub Scanner2SerialReadThread()
    Dim iResult As Integer
    Dim iBytesLeft As Integer
    Dim arrBytes() As Byte

    m_objScanner2Data.m_eThreadState = cDeviceStream.eThreadState.eActive
    m_objScanner2Data.m_szStreamData = String.Empty
    FlushScanner2SerialBuffer()
    Try
      While m_objScanner2Data.m_eThreadState = cDeviceStream.eThreadState.eActive
        If m_objScanner2SerialPort Is Nothing = True Then
          Exit While
        End If
        Try
          iBytesLeft = m_objScanner2SerialPort.BytesToRead
        Catch ex As Exception
          iBytesLeft = -1
        End Try
        If iBytesLeft > 0 Then
          ReDim arrBytes(iBytesLeft - 1)
          Try
            iResult = m_objScanner2SerialPort.Read(arrBytes, 0, arrBytes.Length)
          Catch ex As Exception
            iResult = 0
          End Try
          If iResult > 0 Then
            m_objScanner2Data.m_szStreamData &= ConvertByteArrayToString(arrBytes)
            Thread.Sleep(80)
          End If
        Else
          If m_objScanner2Data.m_szStreamData.Length > 0 Then
            If m_objScanner2Data.m_szStreamData Is Nothing = False AndAlso m_objScanner2Data.m_szStreamData.Length > 0 Then
              m_objScanner2Data.m_szStreamData = m_objScanner2Data.m_szStreamData.Replace(vbLf, "")
              m_objScanner2Data.m_szStreamData = m_objScanner2Data.m_szStreamData.Replace(vbCr, "")
              Instance_OnPacketRecieved(cKeyboardWedge.ReaderTypes.eScanner, m_objScanner2Data.m_szStreamData, String.Empty, String.Empty)
            End If
            FlushScanner2SerialBuffer()
            m_objScanner2Data.m_szStreamData = String.Empty
          Else
            Thread.Sleep(230)
          End If
        End If
      End While
    Catch ex As Exception
      m_objScanner2Data.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    Finally
      m_objScanner2Data.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    End Try
    m_objScanner2Data.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
  End Sub

  ''' <summary>
  ''' True when every character is "0". Nothing and the empty string also return True, so
  ''' DallasSerialReadThread treats an empty line as key-off.
  ''' </summary>
  Private Shared Function AllZero(ByVal szData As String) As Boolean
    If szData Is Nothing = False Then
      For Each sz As Char In szData
        If CStr(sz) <> "0" Then
          Return False
        End If
      Next
    End If
    Return True
  End Function

  ''' <summary>
  ''' Polls the one-wire port every 200 ms. It raises key-off or key-on only when the returned text
  ''' changes, and logs each distinct read error once, not on every failing poll.
  ''' </summary>
  Private Shared Sub TmxDallasSerialReadThread()
    Dim objReadPortResult As cTimex.cReadPortResult
    Dim szLastRead As String = String.Empty
    Dim szLastError As String = String.Empty

    m_objDallasData.m_eThreadState = cDeviceStream.eThreadState.eActive
    m_objDallasData.m_szStreamData = String.Empty
    cLog.Log(m_szAppPath, cLog.eLogType.eTmxPort, "In TmxDallasSerialReadThread")
    Try
      While m_objDallasData.m_eThreadState = cDeviceStream.eThreadState.eActive
        If m_objTmxPort Is Nothing = False Then
          objReadPortResult = m_objTmxPort.ReadPort()
          If objReadPortResult.m_bError = False Then
            ' The change test compares the raw returned text, so key-off followed by the same key
            ' again still counts as a change when the text differs.
            If szLastRead <> objReadPortResult.m_szReturn Then
              szLastRead = objReadPortResult.m_szReturn
              ' The key-off flag takes priority over the returned text. An empty return without
              ' the flag updates szLastRead but raises nothing.
              If objReadPortResult.m_bDallasKeyOff = True Then
                Instance_OnPacketRecieved(cKeyboardWedge.ReaderTypes.eDallasKeyOff, String.Empty, String.Empty, String.Empty)
              Else
                If objReadPortResult.m_szReturn.Length > 0 Then
                  Instance_OnPacketRecieved(cKeyboardWedge.ReaderTypes.eDallasKeyOn, objReadPortResult.m_szReturn, String.Empty, String.Empty)
                End If
              End If
            End If
          Else
            ' Only a new error text is logged. A steady failure writes one log line rather than
            ' five per second.
            If szLastError <> objReadPortResult.m_szError Then
              cLog.Log(m_szAppPath, cLog.eLogType.eTmxPort, "TmxDallasSerialReadThread - Read Error = " & objReadPortResult.m_szError & " Ret = " & objReadPortResult.m_szReturn)
              szLastError = objReadPortResult.m_szError
            End If
          End If
          Thread.Sleep(200)
        Else
          cLog.Log(m_szAppPath, cLog.eLogType.eTmxPort, "Out TmxDallasSerialReadThread m_objTmxPort NULL")
          Exit While
        End If
      End While
    Catch ex As Exception
      cLog.Log(m_szAppPath, cLog.eLogType.eTmxPort, "Out TmxDallasSerialReadThread Ex1: " & ex.Message)
      m_objDallasData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    Finally
      m_objDallasData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
      cLog.Log(m_szAppPath, cLog.eLogType.eTmxPort, "Out TmxDallasSerialReadThread Finally")
    End Try
    m_objDallasData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    cLog.Log(m_szAppPath, cLog.eLogType.eTmxPort, "Out TmxDallasSerialReadThread End Sub")
  End Sub

  ''' <summary>
  ''' Handles two formats on the Dallas serial port: a fixed 11-byte binary frame, and text lines
  ''' ended by LF. The thread starts with a flush and waits 230 ms whenever no bytes are pending.
  ''' </summary>
  Private Shared Sub DallasSerialReadThread()
    Dim arrBytes() As Byte
    Dim iBytesLeft As Integer
    Dim iBytesRead As Integer
    Dim lSerialNumber As Long = -1
    Dim iPos As Integer
    Dim bIsTimeXKeyOn As Boolean = False

    m_objDallasData.m_eThreadState = cDeviceStream.eThreadState.eActive
    m_objDallasData.m_szStreamData = String.Empty
    FlushDallasSerialBuffer()
    Try
      While m_objDallasData.m_eThreadState = cDeviceStream.eThreadState.eActive
        If m_objDallasSerialPort Is Nothing = True Then
          Exit While
        End If
        Try
          iBytesLeft = m_objDallasSerialPort.BytesToRead
        Catch ex As Exception
          iBytesLeft = -1
        End Try
        If iBytesLeft > 0 Then
          ReDim arrBytes(iBytesLeft - 1)
          Try
            iBytesRead = m_objDallasSerialPort.Read(arrBytes, 0, arrBytes.Length)
          Catch ex As Exception
            iBytesRead = 0
          End Try
          If iBytesRead > 0 Then
            bIsTimeXKeyOn = False
            ' A read counts as a binary frame only when exactly 11 bytes arrive in one read with
            ' &HB8 first and &HFB last. A frame split across two reads falls through to the text
            ' branch.
            If iBytesRead = 11 Then
              If arrBytes(0) = &HB8 Then
                If arrBytes(10) = &HFB Then
                  bIsTimeXKeyOn = True
                End If
              End If
            End If
            If bIsTimeXKeyOn = True Then
              Try
                ' Takes the 8 bytes at indexes 1 to 8 as a 64-bit number in machine byte order.
                ' Byte 9 is not used, and the checks above guarantee there are enough bytes.
                lSerialNumber = BitConverter.ToInt64(arrBytes, 1)
              Catch ex As Exception
                lSerialNumber = -1
              End Try
              ' A positive number is raised as key-on in decimal text, while 0 or a negative value
              ' is raised as key-off, still carrying the number as text.
              If lSerialNumber > 0 Then
                Instance_OnPacketRecieved(cKeyboardWedge.ReaderTypes.eDallasKeyOn, lSerialNumber.ToString, String.Empty, String.Empty)
              Else
                Instance_OnPacketRecieved(cKeyboardWedge.ReaderTypes.eDallasKeyOff, lSerialNumber.ToString, String.Empty, String.Empty)
              End If
              FlushDallasSerialBuffer()
              m_objDallasData.m_szStreamData = String.Empty
            Else
              ' Text mode adds each read to the stream and waits for a line feed. Without an LF
              ' the text stays buffered until a later read completes the line.
              m_objDallasData.m_szStreamData &= ConvertByteArrayToString(arrBytes)
              iPos = m_objDallasData.m_szStreamData.IndexOf(ControlChars.Lf)
              If iPos > -1 Then
                ' Mid is 1-based and iPos is 0-based, so taking iPos + 1 characters keeps the text
                ' up to and including the LF. For "00A1\n" (iPos 4) that is all 5 characters, and
                ' anything after the LF is dropped.
                m_objDallasData.m_szStreamData = Mid(m_objDallasData.m_szStreamData, 1, iPos + 1)
                m_objDallasData.m_szStreamData = m_objDallasData.m_szStreamData.Replace(vbLf, "")
                m_objDallasData.m_szStreamData = m_objDallasData.m_szStreamData.Replace(vbCr, "")
                ' A line of zeros, or one that is empty once CR and LF are removed, is key-off.
                ' Any other text is raised as key-on with the line as the key.
                If AllZero(m_objDallasData.m_szStreamData) = True Then
                  Instance_OnPacketRecieved(cKeyboardWedge.ReaderTypes.eDallasKeyOff, m_objDallasData.m_szStreamData, String.Empty, String.Empty)
                Else 'should never hit here for all ones - apart from keyof events we should only get one* per read
                  Instance_OnPacketRecieved(cKeyboardWedge.ReaderTypes.eDallasKeyOn, m_objDallasData.m_szStreamData, String.Empty, String.Empty)
                End If
                FlushDallasSerialBuffer()
                m_objDallasData.m_szStreamData = String.Empty
              End If
            End If
          End If
        Else
          Thread.Sleep(230)
        End If
      End While
    Catch ex As Exception
      m_objDallasData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    Finally
      m_objDallasData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    End Try
    m_objDallasData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
  End Sub

  ''' <summary>
  ''' Per-device-group state shared between the Open and Close routines on the caller's thread and
  ''' the group's reader thread. The state field is the stop handshake between them.
  ''' </summary>
  Private Class cDeviceStream
    Public m_szStreamData As String
    ''' <summary>
    ''' Readers set eActive on entry and loop while it holds. The Close*Ports routines set eAbort to
    ''' stop them, and the readers set eNOTRunning as they leave, which the close routines wait for.
    ''' </summary>
    Public m_eThreadState As eThreadState
    Public m_objExternalDeviceRec As cExternalDevicesRec
    ''' <summary>
    ''' The last value reported, used to suppress repeated events for the same key. Only the Dallas
    ''' paths use it.
    ''' </summary>
    Public m_szLastRead As String
    Public m_bPortOpened As Boolean
    Public m_szOpenError As String
    ''' <summary>
    ''' Non-Nothing means a reader thread has been started for this group. Open routines start a
    ''' thread only when this is Nothing, and the close routines clear it after aborting the thread.
    ''' </summary>
    Public m_objThread As Thread
    Public Sub New()
      m_szStreamData = String.Empty
      m_eThreadState = eThreadState.eNOTRunning
      m_objExternalDeviceRec = New cExternalDevicesRec
      m_szLastRead = String.Empty
      m_bPortOpened = False
      m_szOpenError = String.Empty
      m_objThread = Nothing
    End Sub

    Public Enum eThreadState
      eNOTRunning = 0
      eActive
      eAbort
    End Enum
  End Class

  ''' <summary>
  ''' Decodes with the code page numbered 858, so each received byte becomes one character in the
  ''' stream buffers. Nothing gives an empty string.
  ''' </summary>
  Private Shared Function ConvertByteArrayToString(ByVal b() As Byte) As String
    If b Is Nothing = False Then
      Return System.Text.Encoding.GetEncoding(858).GetString(b, 0, b.Length)
    Else
      Return String.Empty
    End If
  End Function

  ''' <summary>
  ''' UTF-8 decode of the whole array. Nothing throws when b.Length is read, unlike
  ''' ConvertByteArrayToString.
  ''' </summary>
  Private Shared Function ConvertUTF8ByteArrayToString(ByVal b() As Byte) As String
    Return System.Text.Encoding.UTF8.GetString(b, 0, b.Length)
  End Function

  ''' <summary>
  ''' Creates the serial port when needed, applies the device record's settings and opens it. It
  ''' reports success from IsOpen after the attempt, and any exception text from Open goes to
  ''' szError.
  ''' </summary>
  Private Shared Function InitPortFromRec(ByRef objSerialPort As cSerialPortEx, ByVal objExternalDeviceRec As cExternalDevicesRec, ByRef szError As String) As Boolean
    Dim bOpen As Boolean = False

    ' Passed ByRef, so the new port object lands directly in the caller's shared field. The close
    ' routines can then find and release it even if opening fails.
    If objSerialPort Is Nothing = True Then
      objSerialPort = New cSerialPortEx("cKeyboardInput.InitPortFromRec", m_szAppPath)
    End If
    If szError Is Nothing = False Then
      szError = String.Empty
    Else
      szError = String.Empty
    End If
    ' Each setting has its own Try, so one rejected value (for example an unsupported baud rate)
    ' leaves the port's existing value in place and does not stop the remaining settings from
    ' being applied.
    Try
      objSerialPort.BaudRate = objExternalDeviceRec.m_iBaudRate
    Catch ex As Exception
    End Try
    Try
      ' Builds the port name from the record's number. For example, port 3 gives "COM3".
      objSerialPort.PortName = "COM" & CStr(objExternalDeviceRec.m_iComPort)
    Catch ex As Exception
    End Try
    Try
      ' Both timeouts are fixed at 200 ms whatever the record says. The reader threads only call
      ' Read after BytesToRead reports data.
      objSerialPort.WriteTimeout = 200
    Catch ex As Exception
    End Try
    Try
      objSerialPort.ReadTimeout = 200
    Catch ex As Exception
    End Try
    Try
      ' The record's enums are cast straight to the System.IO.Ports types, so their numeric values
      ' are taken as the framework's Parity and StopBits values.
      objSerialPort.Parity = CType(objExternalDeviceRec.m_eParity, System.IO.Ports.Parity)
    Catch ex As Exception
    End Try
    Try
      objSerialPort.DataBits = objExternalDeviceRec.m_iDataBits
    Catch ex As Exception
    End Try
    Try
      objSerialPort.StopBits = CType(objExternalDeviceRec.m_eStopBits, System.IO.Ports.StopBits)
    Catch ex As Exception
    End Try
    Try
      objSerialPort.DtrEnable = objExternalDeviceRec.m_bDTREnable
    Catch ex As Exception
    End Try
    Try
      objSerialPort.RtsEnable = objExternalDeviceRec.m_bRTSEnable
    Catch ex As Exception
    End Try
    Try
      objSerialPort.Open()
    Catch ex As Exception
      szError = ex.Message
    End Try
    Try
      ' IsOpen decides the result, not the absence of an exception, and a throwing IsOpen counts
      ' as closed.
      bOpen = objSerialPort.IsOpen
    Catch ex As Exception
      bOpen = False
    End Try
    Return bOpen
  End Function

  ''' <summary>
  ''' Maps the configured USB port number through cUSBPortMappings, lists HID card readers on that
  ''' port and opens the first one that opens. A reader thread starts only when one did.
  ''' </summary>
  Private Shared Function OpenHIDMagSwipeUSBPort(ByVal szAppPath As String, ByVal objExternalDeviceRec As cExternalDevicesRec, ByRef szError As String) As Boolean
    Dim bOK As Boolean = False
    Dim objPortMapping As cUSBPortMappingsRec
    Dim objDevices As Collection
    Dim objDeviceInfo As cUSB.cDeviceInfo

    If szError Is Nothing = False Then
      szError = String.Empty
    Else
      szError = String.Empty
    End If

    bOK = False
    If m_objMagSwipeUSBPort Is Nothing = True Then
      m_objMagSwipeUSBPort = New cUSB(szAppPath)
      objPortMapping = cUSBPortMappings.GetPort(objExternalDeviceRec.m_iUSBPort)
      ' A missing mapping, or one with an empty USBPort string, skips device discovery and falls
      ' through to the failure branch below.
      If objPortMapping Is Nothing = False AndAlso objPortMapping.USBPort.Length > 0 Then
        objDevices = m_objMagSwipeUSBPort.GetDevicesList(objPortMapping.USBPort, 0, cUSB.cDeviceInfo.eNumDeviceType.eHIDMagSwipe)
        For Each objDeviceInfo In objDevices
          If m_objMagSwipeUSBPort.Open(objDeviceInfo) = True Then
            bOK = True
            Exit For
          End If
        Next
      End If
      ' On failure the fixed message replaces any detail, and CloseMagSwipePorts clears
      ' m_objMagSwipeUSBPort so the next Open retries from scratch.
      If bOK = False Then
        szError = "Failed To Open USB MagSwipe Port"
        CloseMagSwipePorts(False)
      Else
        If m_objMSRData.m_objThread Is Nothing = True Then
          m_objMSRData.m_objThread = New Thread(AddressOf MSRUSBReadThread)
          m_objMSRData.m_objThread.Name = "MSRUSBReadThread"
          m_objMSRData.m_objThread.Start()
        End If
      End If
    Else
      bOK = True
    End If
    Return bOK
  End Function

  ''' <summary>
  ''' Same discovery as OpenHIDMagSwipeUSBPort for the eHIDDallas device type. It starts
  ''' DallasUSBReadThread or closes the Dallas group on failure.
  ''' </summary>
  Private Shared Function OpenHIDDallasUSBPort(ByVal szAppPath As String, ByVal objExternalDeviceRec As cExternalDevicesRec, ByRef szError As String) As Boolean
    Dim bOK As Boolean = False
    Dim objPortMapping As cUSBPortMappingsRec
    Dim objDevices As Collection
    Dim objDeviceInfo As cUSB.cDeviceInfo

    If szError Is Nothing = False Then
      szError = String.Empty
    Else
      szError = String.Empty
    End If

    bOK = False
    If m_objDallasUSBPort Is Nothing = True Then
      m_objDallasUSBPort = New cUSB(szAppPath)
      objPortMapping = cUSBPortMappings.GetPort(objExternalDeviceRec.m_iUSBPort)
      If objPortMapping Is Nothing = False AndAlso objPortMapping.USBPort.Length > 0 Then
        objDevices = m_objDallasUSBPort.GetDevicesList(objPortMapping.USBPort, 0, cUSB.cDeviceInfo.eNumDeviceType.eHIDDallas)
        For Each objDeviceInfo In objDevices
          If m_objDallasUSBPort.Open(objDeviceInfo) = True Then
            bOK = True
            Exit For
          End If
        Next
      End If
      If bOK = False Then
        szError = "Failed To Open USB Dallas Port"
        CloseDallasPorts(False)
      Else
        If m_objDallasData.m_objThread Is Nothing = True Then
          m_objDallasData.m_objThread = New Thread(AddressOf DallasUSBReadThread)
          m_objDallasData.m_objThread.Name = "DallasUSBReadThread"
          m_objDallasData.m_objThread.Start()
        End If
      End If
    Else
      bOK = True
    End If
    Return bOK
  End Function

  ''' <summary>
  ''' Same discovery for an eHIDScanner device on the first scanner slot. Failure closes only the
  ''' first scanner's group.
  ''' </summary>
  Private Shared Function OpenHIDScanner1USBPort(ByVal szAppPath As String, ByVal objExternalDeviceRec As cExternalDevicesRec, ByRef szError As String) As Boolean
    Dim bOK As Boolean = False
    Dim objPortMapping As cUSBPortMappingsRec
    Dim objDevices As Collection
    Dim objDeviceInfo As cUSB.cDeviceInfo

    If szError Is Nothing = False Then
      szError = String.Empty
    Else
      szError = String.Empty
    End If

    bOK = False
    If m_objScanner1USBPort Is Nothing = True Then
      m_objScanner1USBPort = New cUSB(szAppPath)
      objPortMapping = cUSBPortMappings.GetPort(objExternalDeviceRec.m_iUSBPort)
      If objPortMapping Is Nothing = False AndAlso objPortMapping.USBPort.Length > 0 Then
        objDevices = m_objScanner1USBPort.GetDevicesList(objPortMapping.USBPort, 0, cUSB.cDeviceInfo.eNumDeviceType.eHIDScanner)
        For Each objDeviceInfo In objDevices
          If m_objScanner1USBPort.Open(objDeviceInfo) = True Then
            bOK = True
            Exit For
          End If
        Next
      End If
      If bOK = False Then
        szError = "Failed To Open USB Scanner Port"
        CloseScanner1Ports(False)
      Else
        If m_objScanner1Data.m_objThread Is Nothing = True Then
          m_objScanner1Data.m_objThread = New Thread(AddressOf Scanner1USBReadThread)
          m_objScanner1Data.m_objThread.Name = "Scanner1USBReadThread"
          m_objScanner1Data.m_objThread.Start()
        End If
      End If
    Else
      bOK = True
    End If
    Return bOK
  End Function

  ''' <summary>
  ''' Identical to OpenHIDScanner1USBPort, using the second scanner's fields, thread and close
  ''' routine.
  ''' </summary>
  Private Shared Function OpenHIDScanner2USBPort(ByVal szAppPath As String, ByVal objExternalDeviceRec As cExternalDevicesRec, ByRef szError As String) As Boolean
    Dim bOK As Boolean = False
    Dim objPortMapping As cUSBPortMappingsRec
    Dim objDevices As Collection
    Dim objDeviceInfo As cUSB.cDeviceInfo

    If szError Is Nothing = False Then
      szError = String.Empty
    Else
      szError = String.Empty
    End If

    bOK = False

    If m_objScanner2USBPort Is Nothing = True Then
      m_objScanner2USBPort = New cUSB(szAppPath)
      objPortMapping = cUSBPortMappings.GetPort(objExternalDeviceRec.m_iUSBPort)
      If objPortMapping Is Nothing = False AndAlso objPortMapping.USBPort.Length > 0 Then
        objDevices = m_objScanner2USBPort.GetDevicesList(objPortMapping.USBPort, 0, cUSB.cDeviceInfo.eNumDeviceType.eHIDScanner)
        For Each objDeviceInfo In objDevices
          If m_objScanner2USBPort.Open(objDeviceInfo) = True Then
            bOK = True
            Exit For
          End If
        Next
      End If
      If bOK = False Then
        szError = "Failed To Open USB Scanner Port"
        CloseScanner2Ports(False)
      Else
        If m_objScanner2Data.m_objThread Is Nothing = True Then
          m_objScanner2Data.m_objThread = New Thread(AddressOf Scanner2USBReadThread)
          m_objScanner2Data.m_objThread.Name = "Scanner2USBReadThread"
          m_objScanner2Data.m_objThread.Start()
        End If
      End If
    Else
      bOK = True
    End If
    Return bOK
  End Function

  ''' <summary>
  ''' Checks the record before touching the port, then opens the serial port and starts
  ''' MSRSerialReadThread. On failure the MSR group is closed, which disposes the half-created port.
  ''' </summary>
  Private Shared Function OpenMagSwipeSerialPort(ByVal objExternalDeviceRec As cExternalDevicesRec, ByRef szError As String) As Boolean
    Dim bOK As Boolean = False

    If szError Is Nothing = False Then
      szError = String.Empty
    Else
      szError = String.Empty
    End If
    ' Port numbers below 1 mean none was chosen, so the open fails with a message and nothing is
    ' created.
    If objExternalDeviceRec.m_iComPort < 1 Then
      szError = "No Comm Port Selected"
      Return False
    End If
    ' Any baud rate under 1200 is treated as unset. For example, 0 fails here while 9600
    ' continues.
    If objExternalDeviceRec.m_iBaudRate < 1200 Then
      szError = "No Baud Rate Selected"
      Return False
    End If
    If m_objMagSwipeSerialPort Is Nothing Then
      bOK = InitPortFromRec(m_objMagSwipeSerialPort, objExternalDeviceRec, szError)
      If bOK = False Then
        CloseMagSwipePorts(False)
      Else
        If m_objMSRData.m_objThread Is Nothing = True Then
          m_objMSRData.m_objThread = New Thread(AddressOf MSRSerialReadThread)
          m_objMSRData.m_objThread.Name = "MSRSerialReadThread"
          m_objMSRData.m_objThread.Start()
        End If
      End If
    End If
    Return bOK
  End Function

  ''' <summary>
  ''' Rejects an empty OPOS device name, then opens an OPOS scanner and starts
  ''' Scanner1OPOSReadThread. An existing port object means the scanner is already open.
  ''' </summary>
  Private Shared Function OpenScanner1OPOSPort(ByVal objExternalDeviceRec As cExternalDevicesRec, ByRef szError As String) As Boolean
    Dim objResult As cOpos.cOPOSResult
    Dim bOK As Boolean = False

    If szError Is Nothing = False Then
      szError = String.Empty
    Else
      szError = String.Empty
    End If
    If objExternalDeviceRec.OPOSPort.Length < 1 Then
      szError = "No OPOS Device Selected"
      Return False
    End If
    If m_objScanner1OPOSPort Is Nothing Then
      m_objScanner1OPOSPort = New cOpos
      objResult = m_objScanner1OPOSPort.OpenPort(m_szAppPath, cOpos.cOposDevice.eOposDeviceType.eScanner, objExternalDeviceRec.OPOSPort)
      If objResult.m_bOK = False Then
        ' The OPOS error is written to the stream's m_szOpenError. Open passes that same field in
        ' as szError, so Open's result picks the message up from there.
        m_objScanner1Data.m_szOpenError = objResult.m_szError
        CloseScanner1Ports(False)
        Return False
      End If
      If m_objScanner1Data.m_objThread Is Nothing = True Then
        m_objScanner1Data.m_objThread = New Thread(AddressOf Scanner1OPOSReadThread)
        m_objScanner1Data.m_objThread.Name = "Scanner1OPOSReadThread"
        m_objScanner1Data.m_objThread.Start()
      End If
      Return True
    Else
      Return True
    End If
  End Function

  ''' <summary>
  ''' Second-scanner copy of OpenScanner1OPOSPort.
  ''' </summary>
  Private Shared Function OpenScanner2OPOSPort(ByVal objExternalDeviceRec As cExternalDevicesRec, ByRef szError As String) As Boolean
    Dim objResult As cOpos.cOPOSResult
    Dim bOK As Boolean = False

    If szError Is Nothing = False Then
      szError = String.Empty
    Else
      szError = String.Empty
    End If
    If objExternalDeviceRec.OPOSPort.Length < 1 Then
      szError = "No OPOS Device Selected"
      Return False
    End If
    If m_objScanner2OPOSPort Is Nothing Then
      m_objScanner2OPOSPort = New cOpos
      objResult = m_objScanner2OPOSPort.OpenPort(m_szAppPath, cOpos.cOposDevice.eOposDeviceType.eScanner, objExternalDeviceRec.OPOSPort)
      If objResult.m_bOK = False Then
        m_objScanner2Data.m_szOpenError = objResult.m_szError
        CloseScanner2Ports(False)
        Return False
      End If
      If m_objScanner2Data.m_objThread Is Nothing = True Then
        m_objScanner2Data.m_objThread = New Thread(AddressOf Scanner2OPOSReadThread)
        m_objScanner2Data.m_objThread.Name = "Scanner2OPOSReadThread"
        m_objScanner2Data.m_objThread.Start()
      End If
      Return True
    Else
      Return True
    End If
  End Function

  ''' <summary>
  ''' OPOS open for the MSR group, using the eMSR device type and MSROPOSReadThread. On failure it
  ''' closes the whole MSR group.
  ''' </summary>
  Private Shared Function OpenMagSwipeOPOSPort(ByVal objExternalDeviceRec As cExternalDevicesRec, ByRef szError As String) As Boolean
    Dim objResult As cOpos.cOPOSResult
    Dim bOK As Boolean = False

    If szError Is Nothing = False Then
      szError = String.Empty
    Else
      szError = String.Empty
    End If
    If objExternalDeviceRec.OPOSPort.Length < 1 Then
      szError = "No OPOS Device Selected"
      Return False
    End If
    If m_objMagSwipeOPOSPort Is Nothing Then
      m_objMagSwipeOPOSPort = New cOpos
      objResult = m_objMagSwipeOPOSPort.OpenPort(m_szAppPath, cOpos.cOposDevice.eOposDeviceType.eMSR, objExternalDeviceRec.OPOSPort)
      If objResult.m_bOK = False Then
        m_objMSRData.m_szOpenError = objResult.m_szError
        CloseMagSwipePorts(False)
        Return False
      End If
      If m_objMSRData.m_objThread Is Nothing = True Then
        m_objMSRData.m_objThread = New Thread(AddressOf MSROPOSReadThread)
        m_objMSRData.m_objThread.Name = "MSROPOSReadThread"
        m_objMSRData.m_objThread.Start()
      End If
      Return True
    Else
      Return True
    End If
  End Function

  ''' <summary>
  ''' Reports success without opening anything or starting a thread, so no packets come from this
  ''' module for this mode.
  ''' </summary>
  Private Shared Function OpenMagSwipeVerifonePort(ByVal objExternalDeviceRec As cExternalDevicesRec, ByRef szError As String) As Boolean
    szError = String.Empty
    Return True
  End Function

  ''' <summary>
  ''' Starts the scanner driver, whose scans arrive through the OnScanBarcode handler rather than a
  ''' polling thread. szError is never set here. The KeyDown and KeyUp handlers drive the scan from
  ''' the Print key.
  ''' </summary>
  Private Shared Function OpenScanner1HoneyWellPort(ByVal objExternalDeviceRec As cExternalDevicesRec, ByRef szError As String) As Boolean
    Dim bOK As Boolean = False

    If m_objHoneyWellScanner1 Is Nothing = True Then
      m_objHoneyWellScanner1 = New cHoneywellDriver
      bOK = m_objHoneyWellScanner1.InitScanner()
      If bOK = False Then
        CloseScanner1Ports(False)
      End If
    End If
    Return bOK
  End Function

  ''' <summary>
  ''' Second-scanner copy of OpenScanner1HoneyWellPort, sharing the same Print-key handling.
  ''' </summary>
  Private Shared Function OpenScanner2HoneyWellPort(ByVal objExternalDeviceRec As cExternalDevicesRec, ByRef szError As String) As Boolean
    Dim bOK As Boolean = False

    If m_objHoneyWellScanner2 Is Nothing = True Then
      m_objHoneyWellScanner2 = New cHoneywellDriver
      bOK = m_objHoneyWellScanner2.InitScanner()
      If bOK = False Then
        CloseScanner2Ports(False)
      End If
    End If
    Return bOK
  End Function

  ''' <summary>
  ''' Same validation and serial open as OpenMagSwipeSerialPort, starting Scanner1SerialReadThread
  ''' on success.
  ''' </summary>
  Private Shared Function OpenScanner1SerialPort(ByVal objExternalDeviceRec As cExternalDevicesRec, ByRef szError As String) As Boolean
    Dim bOK As Boolean = False

    If szError Is Nothing = False Then
      szError = String.Empty
    Else
      szError = String.Empty
    End If
    If objExternalDeviceRec.m_iComPort < 1 Then
      szError = "No Comm Port Selected"
      Return False
    End If
    If objExternalDeviceRec.m_iBaudRate < 1200 Then
      szError = "No Baud Rate Selected"
      Return False
    End If
    If m_objScanner1SerialPort Is Nothing Then
      bOK = InitPortFromRec(m_objScanner1SerialPort, objExternalDeviceRec, szError)
      If bOK = False Then
        CloseScanner1Ports(False)
      Else
        If m_objScanner1Data.m_objThread Is Nothing = True Then
          m_objScanner1Data.m_objThread = New Thread(AddressOf Scanner1SerialReadThread)
          m_objScanner1Data.m_objThread.Name = "Scanner1SerialReadThread"
          m_objScanner1Data.m_objThread.Start()
        End If
      End If
    End If
    Return bOK
  End Function

  ''' <summary>
  ''' Second-scanner copy of OpenScanner1SerialPort.
  ''' </summary>
  Private Shared Function OpenScanner2SerialPort(ByVal objExternalDeviceRec As cExternalDevicesRec, ByRef szError As String) As Boolean
    Dim bOK As Boolean = False

    If szError Is Nothing = False Then
      szError = String.Empty
    Else
      szError = String.Empty
    End If
    If objExternalDeviceRec.m_iComPort < 1 Then
      szError = "No Comm Port Selected"
      Return False
    End If
    If objExternalDeviceRec.m_iBaudRate < 1200 Then
      szError = "No Baud Rate Selected"
      Return False
    End If
    If m_objScanner2SerialPort Is Nothing Then
      bOK = InitPortFromRec(m_objScanner2SerialPort, objExternalDeviceRec, szError)
      If bOK = False Then
        CloseScanner2Ports(False)
      Else
        If m_objScanner2Data.m_objThread Is Nothing = True Then
          m_objScanner2Data.m_objThread = New Thread(AddressOf Scanner2SerialReadThread)
          m_objScanner2Data.m_objThread.Name = "Scanner2SerialReadThread"
          m_objScanner2Data.m_objThread.Start()
        End If
      End If
    End If
    Return bOK
  End Function

  ''' <summary>
  ''' Opens the proximity reader through cProximityReaders. Card reads then arrive through the
  ''' OnCardRead event, with no polling thread. Success needs a result object without m_bError.
  ''' </summary>
  Private Shared Function OpenProximityPort(ByVal objExternalDeviceRec As cExternalDevicesRec, ByRef szError As String) As Boolean
    Dim bOK As Boolean = False 'Dont really need bOK with new code, just copied existing function here

    If szError Is Nothing = False Then
      szError = String.Empty
    Else
      szError = String.Empty
    End If
    If m_objProximityReader Is Nothing Then
      Dim objResult As cProximityReaders.cConnectResult = Nothing
      'open the proximity port only if the device is serial or usb, otherwise store the basic device info
      '(e.g. - keyboard, A8...)
      If objExternalDeviceRec.m_eCommsMode <> cExternalDevicesRec.eCommsMode.eNONE Then
        m_objProximityReader = New cProximityReaders
        objResult = m_objProximityReader.OpenReader(m_szAppPath, objExternalDeviceRec)
      End If
      If objResult Is Nothing = False Then
        If objResult.m_bError = True Then
          szError = objResult.m_szError
        Else
          bOK = True
        End If
      Else
        bOK = False
      End If
      If bOK = False Then
        CloseProximityPorts(False)
      End If
    End If
    Return bOK
  End Function

  ''' <summary>
  ''' Same validation and serial open as the other serial devices, starting DallasSerialReadThread
  ''' on success.
  ''' </summary>
  Private Shared Function OpenDallasSerialPort(ByVal objExternalDeviceRec As cExternalDevicesRec, ByRef szError As String) As Boolean
    Dim bOK As Boolean = False

    If szError Is Nothing = False Then
      szError = String.Empty
    Else
      szError = String.Empty
    End If
    If objExternalDeviceRec.m_iComPort < 1 Then
      szError = "No Comm Port Selected"
      Return False
    End If
    If objExternalDeviceRec.m_iBaudRate < 1200 Then
      szError = "No Baud Rate Selected"
      Return False
    End If
    If m_objDallasSerialPort Is Nothing Then
      bOK = InitPortFromRec(m_objDallasSerialPort, objExternalDeviceRec, szError)
      If bOK = False Then
        CloseDallasPorts(False)
      Else
        If m_objDallasData.m_objThread Is Nothing = True Then
          m_objDallasData.m_objThread = New Thread(AddressOf DallasSerialReadThread)
          m_objDallasData.m_objThread.Name = "DallasSerialReadThread"
          m_objDallasData.m_objThread.Start()
        End If
      End If
    End If
    Return bOK
  End Function

  ''' <summary>
  ''' Waits 200 ms so in-flight bytes arrive, then reads and discards whatever is buffered. Read
  ''' errors are ignored, and nothing happens when the port is Nothing or closed.
  ''' </summary>
  Private Shared Sub FlushDallasSerialBuffer()
    Dim iBytesLeft As Integer
    Dim arrBytes() As Byte

    If m_objDallasSerialPort Is Nothing = False AndAlso m_objDallasSerialPort.IsOpen = True Then
      Thread.Sleep(200)
      Try
        iBytesLeft = m_objDallasSerialPort.BytesToRead
      Catch ex As Exception
        iBytesLeft = -1
      End Try
      If iBytesLeft > 0 Then
        ReDim arrBytes(iBytesLeft - 1)
        Try
          m_objDallasSerialPort.Read(arrBytes, 0, arrBytes.Length)
        Catch ex As Exception
        End Try
      End If
    End If

  End Sub

  ''' <summary>
  ''' MSR-port copy of FlushDallasSerialBuffer.
  ''' </summary>
  Private Shared Sub FlushMagSwipeSerialBuffer()
    Dim iBytesLeft As Integer
    Dim arrBytes() As Byte

    If m_objMagSwipeSerialPort Is Nothing = False AndAlso m_objMagSwipeSerialPort.IsOpen = True Then
      Thread.Sleep(200)
      Try
        iBytesLeft = m_objMagSwipeSerialPort.BytesToRead
      Catch ex As Exception
        iBytesLeft = -1
      End Try
      If iBytesLeft > 0 Then
        ReDim arrBytes(iBytesLeft - 1)
        Try
          m_objMagSwipeSerialPort.Read(arrBytes, 0, arrBytes.Length)
        Catch ex As Exception
        End Try
      End If
    End If
  End Sub

  ''' <summary>
  ''' First-scanner copy of FlushDallasSerialBuffer.
  ''' </summary>
  Private Shared Sub FlushScanner1SerialBuffer()
    Dim iBytesLeft As Integer
    Dim arrBytes() As Byte

    If m_objScanner1SerialPort Is Nothing = False AndAlso m_objScanner1SerialPort.IsOpen = True Then
      Thread.Sleep(200)
      Try
        iBytesLeft = m_objScanner1SerialPort.BytesToRead
      Catch ex As Exception
        iBytesLeft = -1
      End Try
      If iBytesLeft > 0 Then
        ReDim arrBytes(iBytesLeft - 1)
        Try
          m_objScanner1SerialPort.Read(arrBytes, 0, arrBytes.Length)
        Catch ex As Exception
        End Try
      End If
    End If
  End Sub

  ''' <summary>
  ''' Second-scanner copy of FlushDallasSerialBuffer.
  ''' </summary>
  Private Shared Sub FlushScanner2SerialBuffer()
    Dim iBytesLeft As Integer
    Dim arrBytes() As Byte

    If m_objScanner2SerialPort Is Nothing = False AndAlso m_objScanner2SerialPort.IsOpen = True Then
      Thread.Sleep(200)
      Try
        iBytesLeft = m_objScanner2SerialPort.BytesToRead
      Catch ex As Exception
        iBytesLeft = -1
      End Try
      If iBytesLeft > 0 Then
        ReDim arrBytes(iBytesLeft - 1)
        Try
          m_objScanner2SerialPort.Read(arrBytes, 0, arrBytes.Length)
        Catch ex As Exception
        End Try
      End If
    End If
  End Sub

  ''' <summary>
  ''' Stops the MSR reader thread, then releases every MSR transport: comms, serial, USB and the two
  ''' reader drivers. Every field ends as Nothing so the next Open starts clean, and it is also the
  ''' cleanup each failed MSR open calls.
  ''' </summary>
  Private Shared Sub CloseMagSwipePorts(ByVal bAppExit As Boolean)
    Dim iCount As Integer

    ' The comms object is closed before the thread is stopped, which makes MicrosMSRReadThread
    ' leave its loop through its PortOpen check.
    If m_objMicrosComms Is Nothing = False Then
      m_objMicrosComms.Close()
      m_objMicrosComms = Nothing
    End If
    ' Asks the loop to stop at its next check. Abort below interrupts it even while it is asleep.
    If m_objMSRData.m_eThreadState <> cDeviceStream.eThreadState.eNOTRunning Then
      m_objMSRData.m_eThreadState = cDeviceStream.eThreadState.eAbort
    End If
    If m_objMSRData.m_objThread Is Nothing = False Then
      Try
        ' Thread.Abort raises ThreadAbortException inside the reader thread. Its Finally then sets
        ' eNOTRunning, which the wait below watches for.
        m_objMSRData.m_objThread.Abort()
      Catch ex As Exception
      End Try
      iCount = 0
      ' Outside application exit, waits in 500 ms steps for the thread to report eNOTRunning. It
      ' gives up after 21 sleeps, about 10.5 seconds. On exit there is no wait at all.
      If bAppExit = False Then
        While m_objMSRData.m_eThreadState <> cDeviceStream.eThreadState.eNOTRunning
          Thread.Sleep(500)
          iCount += 1
          If iCount > 20 Then
            Exit While
          End If
        End While
      End If
      m_objMSRData.m_objThread = Nothing
    Else
      ' No thread was ever started, so the state is reset directly. This clears an eAbort set just
      ' above that no thread would ever answer.
      m_objMSRData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    End If
    ' Ports are closed only after the thread has stopped or the wait has run out, so the reader is
    ' not left polling a disposed port.
    CloseSerialPort(m_objMagSwipeSerialPort)
    If m_objMagSwipeUSBPort Is Nothing = False Then
      If m_objMagSwipeUSBPort.IsOpen = True Then
        Try
          m_objMagSwipeUSBPort.ClosePort()
        Catch ex As Exception
        End Try
      End If
      m_objMagSwipeUSBPort = Nothing
    End If
    If m_objSharpUPX500Msr Is Nothing = False Then
      Try
        m_objSharpUPX500Msr.Close()
      Catch ex As Exception
      End Try
      m_objSharpUPX500Msr = Nothing
    End If
    If m_objZonalMSR Is Nothing = False Then
      Try
        m_objZonalMSR.Close()
      Catch ex As Exception
      End Try
      m_objZonalMSR = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Stops the first scanner's thread with the same abort-and-wait steps as CloseMagSwipePorts. It
  ''' then closes the driver, the USB port and the serial port, leaving each field Nothing.
  ''' </summary>
  Private Shared Sub CloseScanner1Ports(ByVal bAppExit As Boolean)
    Dim iCount As Integer

    If m_objScanner1Data.m_eThreadState <> cDeviceStream.eThreadState.eNOTRunning Then
      m_objScanner1Data.m_eThreadState = cDeviceStream.eThreadState.eAbort
    End If
    If m_objScanner1Data.m_objThread Is Nothing = False Then
      Try
        m_objScanner1Data.m_objThread.Abort()
      Catch ex As Exception
      End Try
      iCount = 0
      If bAppExit = False Then
        While m_objScanner1Data.m_eThreadState <> cDeviceStream.eThreadState.eNOTRunning
          Thread.Sleep(500)
          iCount += 1
          If iCount > 20 Then
            Exit While
          End If
        End While
      End If
      m_objScanner1Data.m_objThread = Nothing
    Else
      m_objScanner1Data.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    End If
    If m_objHoneyWellScanner1 Is Nothing = False Then
      m_objHoneyWellScanner1.CloseScanner()
      m_objHoneyWellScanner1 = Nothing
    End If
    If m_objScanner1USBPort Is Nothing = False Then
      m_objScanner1USBPort.ClosePort()
      m_objScanner1USBPort = Nothing
    End If
    CloseSerialPort(m_objScanner1SerialPort)
  End Sub

  ''' <summary>
  ''' Closes, disposes and clears a serial port, ignoring errors from either step. ByRef makes the
  ''' shared field itself Nothing, which is what the open routines test.
  ''' </summary>
  Private Shared Sub CloseSerialPort(ByRef objPort As cSerialPortEx)
    If objPort Is Nothing = False Then
      If objPort.IsOpen = True Then
        Try
          objPort.Close()
        Catch ex As Exception
        End Try
      End If
      Try
        objPort.Dispose()
      Catch ex As Exception
      End Try
      objPort = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Second-scanner copy of CloseScanner1Ports.
  ''' </summary>
  Private Shared Sub CloseScanner2Ports(ByVal bAppExit As Boolean)
    Dim iCount As Integer

    If m_objScanner2Data.m_eThreadState <> cDeviceStream.eThreadState.eNOTRunning Then
      m_objScanner2Data.m_eThreadState = cDeviceStream.eThreadState.eAbort
    End If
    If m_objScanner2Data.m_objThread Is Nothing = False Then
      Try
        m_objScanner2Data.m_objThread.Abort()
      Catch ex As Exception
      End Try
      iCount = 0
      If bAppExit = False Then
        While m_objScanner2Data.m_eThreadState <> cDeviceStream.eThreadState.eNOTRunning
          Thread.Sleep(500)
          iCount += 1
          If iCount > 20 Then
            Exit While
          End If
        End While
      End If
      m_objScanner2Data.m_objThread = Nothing
    Else
      m_objScanner2Data.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    End If
    If m_objHoneyWellScanner2 Is Nothing = False Then
      m_objHoneyWellScanner2.CloseScanner()
      m_objHoneyWellScanner2 = Nothing
    End If
    If m_objScanner2USBPort Is Nothing = False Then
      m_objScanner2USBPort.ClosePort()
      m_objScanner2USBPort = Nothing
    End If
    CloseSerialPort(m_objScanner2SerialPort)
  End Sub

  ''' <summary>
  ''' Stops the Dallas thread in the same way, then closes the one-wire, USB and serial transports.
  ''' The native contactless readers have no port object, so stopping their thread is all that is
  ''' needed.
  ''' </summary>
  Private Shared Sub CloseDallasPorts(ByVal bAppExit As Boolean)
    Dim iCount As Integer

    If m_objDallasData.m_eThreadState <> cDeviceStream.eThreadState.eNOTRunning Then
      m_objDallasData.m_eThreadState = cDeviceStream.eThreadState.eAbort
    End If
    If m_objDallasData.m_objThread Is Nothing = False Then
      Try
        m_objDallasData.m_objThread.Abort()
      Catch ex As Exception
      End Try
      iCount = 0
      If bAppExit = False Then
        While m_objDallasData.m_eThreadState <> cDeviceStream.eThreadState.eNOTRunning
          Thread.Sleep(500)
          iCount += 1
          If iCount > 20 Then
            Exit While
          End If
        End While
      End If
      m_objDallasData.m_objThread = Nothing
    Else
      m_objDallasData.m_eThreadState = cDeviceStream.eThreadState.eNOTRunning
    End If
    If m_objTmxPort Is Nothing = False Then
      cLog.Log(m_szAppPath, cLog.eLogType.eTmxPort, "In Close Dallas Ports Tmx")
      m_objTmxPort.ClosePort()
      m_objTmxPort = Nothing
    End If
    If m_objDallasUSBPort Is Nothing = False Then
      m_objDallasUSBPort.ClosePort()
      m_objDallasUSBPort = Nothing
    End If
    CloseSerialPort(m_objDallasSerialPort)
  End Sub

  ''' <summary>
  ''' Closes and clears the proximity reader. There is no thread to stop because it delivers data
  ''' through events, and bAppExit plays no part here.
  ''' </summary>
  Private Shared Sub CloseProximityPorts(ByVal bAppExit As Boolean)
    If m_objProximityReader Is Nothing = False Then
      m_objProximityReader.CloseReader()
      m_objProximityReader = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Makes objInstance the instance that receives device packets. It closes every other open
  ''' instance, stores the current GUID as this one's predecessor, copies in the device comms modes
  ''' and registers it. A GUID already in the table is ignored.
  ''' </summary>
  Public Shared Sub OpenInstance(ByVal objThisEcr As cECRRec, ByVal objCallingForm As Form, ByVal objInstance As cKeyboardInstance, ByVal bSupportVerifone As Boolean)
    Dim objLastInstance As cKeyboardInstance = Nothing

    If objInstance Is Nothing = False Then
      If m_arrInstances.ContainsKey(objInstance.InstanceGUID) = False Then
        Dim iClosed As Integer = 0
        If m_arrInstances.Count > 0 Then
          Dim objDictionaryEntry As DictionaryEntry
          ' Only instances not already closed are closed. They stay in the table, so CloseInstance
          ' can later reopen them by GUID.
          For Each oEntry As Object In m_arrInstances
            objDictionaryEntry = CType(oEntry, DictionaryEntry)
            objLastInstance = CType(objDictionaryEntry.Value, cKeyboardInstance)
            If objLastInstance.InstanceClosed = False Then
              objLastInstance.CloseInstance()
              iClosed += 1 'there is only ever one open instance at a time (ok not actually but the sub closes the last one)
            End If
          Next
        End If
        ' Checked again after the loop. Closing the others does not touch the table, so this
        ' normally repeats the outer test.
        If m_arrInstances.ContainsKey(objInstance.InstanceGUID) = False Then
          objInstance.BaseForm = objCallingForm
          ' The current GUID before this call becomes the fallback that CloseInstance reopens.
          ' Nested instances therefore form a chain back to the first.
          objInstance.PreviousInstanceGUID = m_szThisGUIDInstance
          ' The modes come from the last Open call. Open later pushes any changes to every
          ' registered instance.
          objInstance.Scanner1CommsMode = m_objScanner1Data.m_objExternalDeviceRec.m_eCommsMode
          objInstance.Scanner2CommsMode = m_objScanner2Data.m_objExternalDeviceRec.m_eCommsMode
          objInstance.DallasCommsMode = m_objDallasData.m_objExternalDeviceRec.m_eCommsMode
          objInstance.ProximityCommsMode = m_objProximityData.m_objExternalDeviceRec.m_eCommsMode
          objInstance.ProximityReadCardSerialAsHex = m_objProximityData.m_objExternalDeviceRec.m_bCardTagAsHex
          objInstance.MSRCommsMode = m_objMSRData.m_objExternalDeviceRec.m_eCommsMode
          objInstance.InstanceOpened = True
          objInstance.SupportVerifone = bSupportVerifone
          m_arrInstances.Add(objInstance.InstanceGUID, objInstance)
          ' The GUID is set before OpenInstance runs, so packets raised during the instance's own
          ' open already reach it.
          m_szThisGUIDInstance = objInstance.InstanceGUID
          objInstance.OpenInstance()
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Closes the instance, removes it from the table and reopens its predecessor if that is still
  ''' registered and closed. The predecessor then becomes current.
  ''' </summary>
  Public Shared Sub CloseInstance(ByVal objInstance As cKeyboardInstance)
    Dim objLastInstance As cKeyboardInstance = Nothing
    Dim szPreviousGUID As String = String.Empty

    If objInstance Is Nothing = False Then
      objInstance.CloseInstance()
      If m_arrInstances.ContainsKey(objInstance.InstanceGUID) = True Then
        m_arrInstances.Remove(objInstance.InstanceGUID)
      Else
        ' An unregistered instance that was never opened stops here. An unregistered one that was
        ' opened still goes on to reopen its predecessor.
        If objInstance.InstanceOpened = False Then
          Return
        End If
      End If
      'open the previous instance if it is there
      szPreviousGUID = objInstance.PreviousInstanceGUID
      ' With no predecessor and no other instance registered there is nothing to reopen, and
      ' m_szThisGUIDInstance keeps the closed instance's GUID.
      If szPreviousGUID.Length = 0 Then
        If m_arrInstances.Count = 0 Then
          Return
        End If
      End If
      Dim objDictionaryEntry As DictionaryEntry
      For Each oEntry As Object In m_arrInstances
        objDictionaryEntry = CType(oEntry, DictionaryEntry)
        objLastInstance = CType(objDictionaryEntry.Value, cKeyboardInstance)
        ' Only a closed instance whose GUID matches is reopened. If the predecessor was removed
        ' already, nothing is reopened and routing stays on the closed GUID.
        If objLastInstance.InstanceClosed = True AndAlso objLastInstance.InstanceGUID = szPreviousGUID Then
          objLastInstance.OpenInstance()
          m_szThisGUIDInstance = objLastInstance.InstanceGUID
          Return
        End If
      Next
    End If
  End Sub

  ''' <summary>
  ''' Open's report of per-device open errors. A field is empty when that device opened, or when its
  ''' configuration did not change and it was left alone.
  ''' </summary>
  Public Class cOpenPortsResult
    Public m_szDallasOpenError As String = String.Empty
    Public m_szMSROpenError As String = String.Empty
    Public m_szScanner1OpenError As String = String.Empty
    Public m_szScanner2OpenError As String = String.Empty
    Public m_szProximityOpenError As String = String.Empty
  End Class

  ''' <summary>
  ''' Loads the five device records and, for each one that differs from the stored copy, closes that
  ''' group, stores the new record, opens by comms mode and tells every instance the new mode.
  ''' Unchanged devices keep their ports and threads.
  ''' </summary>
  Public Shared Function Open(ByVal szAppPath As String) As cOpenPortsResult
    Dim objExternalDevices As New cExternalDevices
    Dim objScanner1Rec As cExternalDevicesRec = objExternalDevices.GetDeviceRec(cExternalDevicesRec.eDeviceType.eScanner1)
    Dim objScanner2Rec As cExternalDevicesRec = objExternalDevices.GetDeviceRec(cExternalDevicesRec.eDeviceType.eScanner2)
    Dim objMSRRec As cExternalDevicesRec = objExternalDevices.GetDeviceRec(cExternalDevicesRec.eDeviceType.eMSR)
    Dim objDallasRec As cExternalDevicesRec = objExternalDevices.GetDeviceRec(cExternalDevicesRec.eDeviceType.eDallasReader)
    Dim objProxRec As cExternalDevicesRec = objExternalDevices.GetDeviceRec(cExternalDevicesRec.eDeviceType.eProximityReader)
    Dim objResult As New cOpenPortsResult
    Dim objDictionaryEntry As DictionaryEntry

    ' Stored for the logging, reader constructors and instance opening that run later on other
    ' threads.
    m_szAppPath = szAppPath
    If m_objScanner1Data.m_objExternalDeviceRec.IsDifferent(objScanner1Rec) = True Then
      ' The old group is closed before the new record is copied, so the ports of the previous
      ' configuration are released under the old settings.
      CloseScanner1Ports(False)
      m_objScanner1Data.m_objExternalDeviceRec.CopyFromRec(objScanner1Rec)
      Select Case m_objScanner1Data.m_objExternalDeviceRec.m_eCommsMode
        Case cExternalDevicesRec.eCommsMode.eSerial
          m_objScanner1Data.m_bPortOpened = OpenScanner1SerialPort(m_objScanner1Data.m_objExternalDeviceRec, m_objScanner1Data.m_szOpenError)
        ' Keyboard mode opens nothing. The scanner types keystrokes into the form, and the
        ' instance's wedge parses them through AddData.
        Case cExternalDevicesRec.eCommsMode.eKeyboard
          m_objScanner1Data.m_bPortOpened = True
        Case cExternalDevicesRec.eCommsMode.eHoneywellDriver
          m_objScanner1Data.m_bPortOpened = OpenScanner1HoneyWellPort(m_objScanner1Data.m_objExternalDeviceRec, m_objScanner1Data.m_szOpenError)
        Case cExternalDevicesRec.eCommsMode.eOPOS
          m_objScanner1Data.m_bPortOpened = OpenScanner1OPOSPort(m_objScanner1Data.m_objExternalDeviceRec, m_objScanner1Data.m_szOpenError)
        Case cExternalDevicesRec.eCommsMode.eNONE
          m_objScanner1Data.m_bPortOpened = False
        Case cExternalDevicesRec.eCommsMode.eUSB
          m_objScanner1Data.m_bPortOpened = OpenHIDScanner1USBPort(szAppPath, m_objScanner1Data.m_objExternalDeviceRec, m_objScanner1Data.m_szOpenError)
        Case Else
          m_objScanner1Data.m_bPortOpened = False
      End Select
      ' The error is copied only on failure. The open routines write it into the stream's
      ' m_szOpenError through ByRef.
      If m_objScanner1Data.m_bPortOpened = False Then
        objResult.m_szScanner1OpenError = m_objScanner1Data.m_szOpenError
      Else
        objResult.m_szScanner1OpenError = String.Empty
      End If
      ' Every registered instance, open or closed, gets the new mode, so a closed instance
      ' reopened later parses input correctly.
      For Each oEntry As Object In m_arrInstances
        objDictionaryEntry = CType(oEntry, DictionaryEntry)
        CType(objDictionaryEntry.Value, cKeyboardInstance).Scanner1CommsMode = m_objScanner1Data.m_objExternalDeviceRec.m_eCommsMode
      Next
    End If
    If m_objScanner2Data.m_objExternalDeviceRec.IsDifferent(objScanner2Rec) = True Then
      CloseScanner2Ports(False)
      m_objScanner2Data.m_objExternalDeviceRec.CopyFromRec(objScanner2Rec)
      Select Case m_objScanner2Data.m_objExternalDeviceRec.m_eCommsMode
        Case cExternalDevicesRec.eCommsMode.eSerial
          m_objScanner2Data.m_bPortOpened = OpenScanner2SerialPort(m_objScanner2Data.m_objExternalDeviceRec, m_objScanner2Data.m_szOpenError)
        Case cExternalDevicesRec.eCommsMode.eKeyboard
          m_objScanner2Data.m_bPortOpened = True
        Case cExternalDevicesRec.eCommsMode.eHoneywellDriver
          m_objScanner2Data.m_bPortOpened = OpenScanner2HoneyWellPort(m_objScanner2Data.m_objExternalDeviceRec, m_objScanner2Data.m_szOpenError)
        Case cExternalDevicesRec.eCommsMode.eOPOS
          m_objScanner2Data.m_bPortOpened = OpenScanner2OPOSPort(m_objScanner2Data.m_objExternalDeviceRec, m_objScanner2Data.m_szOpenError)
        Case cExternalDevicesRec.eCommsMode.eNONE
          m_objScanner2Data.m_bPortOpened = False
        Case cExternalDevicesRec.eCommsMode.eUSB
          m_objScanner2Data.m_bPortOpened = OpenHIDScanner2USBPort(szAppPath, m_objScanner2Data.m_objExternalDeviceRec, m_objScanner2Data.m_szOpenError)
        Case Else
          m_objScanner2Data.m_bPortOpened = False
      End Select
      If m_objScanner2Data.m_bPortOpened = False Then
        objResult.m_szScanner2OpenError = m_objScanner2Data.m_szOpenError
      Else
        objResult.m_szScanner2OpenError = String.Empty
      End If
      For Each oEntry As Object In m_arrInstances
        objDictionaryEntry = CType(oEntry, DictionaryEntry)
        CType(objDictionaryEntry.Value, cKeyboardInstance).Scanner2CommsMode = m_objScanner2Data.m_objExternalDeviceRec.m_eCommsMode
      Next
    End If
    If m_objMSRData.m_objExternalDeviceRec.IsDifferent(objMSRRec) = True Then
      CloseMagSwipePorts(False)
      m_objMSRData.m_objExternalDeviceRec.CopyFromRec(objMSRRec)
      Select Case m_objMSRData.m_objExternalDeviceRec.m_eCommsMode
        Case cExternalDevicesRec.eCommsMode.eSharp_UPX500Driver
          m_objMSRData.m_bPortOpened = OpenUPX500Msr(m_objMSRData.m_szOpenError)
        Case cExternalDevicesRec.eCommsMode.eSerial
          m_objMSRData.m_bPortOpened = OpenMagSwipeSerialPort(m_objMSRData.m_objExternalDeviceRec, m_objMSRData.m_szOpenError)
        Case cExternalDevicesRec.eCommsMode.eOPOS
          m_objMSRData.m_bPortOpened = OpenMagSwipeOPOSPort(m_objMSRData.m_objExternalDeviceRec, m_objMSRData.m_szOpenError)
        Case cExternalDevicesRec.eCommsMode.eKeyboard
          m_objMSRData.m_bPortOpened = True
        Case cExternalDevicesRec.eCommsMode.eUSB
          m_objMSRData.m_bPortOpened = OpenHIDMagSwipeUSBPort(szAppPath, m_objMSRData.m_objExternalDeviceRec, m_objMSRData.m_szOpenError)
        ' The MSR group supports more driver modes than the scanners. The UPX500 mode here shares
        ' its name with the Dallas UPX500 mode but opens the card reader.
        Case cExternalDevicesRec.eCommsMode.eVerifone
          m_objMSRData.m_bPortOpened = OpenMagSwipeVerifonePort(m_objMSRData.m_objExternalDeviceRec, m_objMSRData.m_szOpenError)
        Case cExternalDevicesRec.eCommsMode.eNONE
          m_objMSRData.m_bPortOpened = False
        Case cExternalDevicesRec.eCommsMode.eZonali700Driver
          m_objMSRData.m_bPortOpened = OpenZonali700oMSR(m_objMSRData.m_szOpenError)
        Case cExternalDevicesRec.eCommsMode.eMicrosWS6
          m_objMSRData.m_bPortOpened = OpenMicrosWS6MSR(m_objMSRData.m_szOpenError)
        Case Else
          m_objMSRData.m_bPortOpened = False
      End Select
      If m_objMSRData.m_bPortOpened = False Then
        objResult.m_szMSROpenError = m_objMSRData.m_szOpenError
      Else
        objResult.m_szMSROpenError = String.Empty
      End If
      For Each oEntry As Object In m_arrInstances
        objDictionaryEntry = CType(oEntry, DictionaryEntry)
        CType(objDictionaryEntry.Value, cKeyboardInstance).MSRCommsMode = m_objMSRData.m_objExternalDeviceRec.m_eCommsMode
      Next
    End If
    If m_objDallasData.m_objExternalDeviceRec.IsDifferent(objDallasRec) = True Then
      CloseDallasPorts(False)
      m_objDallasData.m_objExternalDeviceRec.CopyFromRec(objDallasRec)
      Select Case m_objDallasData.m_objExternalDeviceRec.m_eCommsMode
        Case cExternalDevicesRec.eCommsMode.eNONE
          m_objDallasData.m_bPortOpened = False
        Case cExternalDevicesRec.eCommsMode.eOneWireDriver
          ' OpenTmxPort reports through a result object rather than ByRef, so success and the
          ' error text are copied across by hand.
          Dim objOpenResult As cTimex.cOpenPortResult = OpenTmxPort()

          m_objDallasData.m_bPortOpened = objOpenResult.m_bError = False
          m_objDallasData.m_szOpenError = objOpenResult.m_szError
        Case cExternalDevicesRec.eCommsMode.eSharp_UPV5500Driver
          m_objDallasData.m_bPortOpened = OpenSharp_UPV5500_DallasReader(m_objDallasData.m_szOpenError)
        Case cExternalDevicesRec.eCommsMode.eSharp_UPX500Driver
          m_objDallasData.m_bPortOpened = OpenSharp_UPX500_DallasReader(m_objDallasData.m_szOpenError)
        Case cExternalDevicesRec.eCommsMode.eKeyboard
          m_objDallasData.m_bPortOpened = True
        Case cExternalDevicesRec.eCommsMode.eSerial
          m_objDallasData.m_bPortOpened = OpenDallasSerialPort(m_objDallasData.m_objExternalDeviceRec, m_objDallasData.m_szOpenError)
        Case cExternalDevicesRec.eCommsMode.eUSB
          m_objDallasData.m_bPortOpened = OpenHIDDallasUSBPort(szAppPath, m_objDallasData.m_objExternalDeviceRec, m_objDallasData.m_szOpenError)
        Case Else
          m_objDallasData.m_bPortOpened = False
      End Select
      If m_objDallasData.m_bPortOpened = False Then
        objResult.m_szDallasOpenError = m_objDallasData.m_szOpenError
      Else
        objResult.m_szDallasOpenError = String.Empty
      End If
      For Each oEntry As Object In m_arrInstances
        objDictionaryEntry = CType(oEntry, DictionaryEntry)
        CType(objDictionaryEntry.Value, cKeyboardInstance).DallasCommsMode = m_objDallasData.m_objExternalDeviceRec.m_eCommsMode
      Next
    End If
    If m_objProximityData.m_objExternalDeviceRec.IsDifferent(objProxRec) = True Then
      CloseProximityPorts(False)
      m_objProximityData.m_objExternalDeviceRec.CopyFromRec(objProxRec)
      Select Case m_objProximityData.m_objExternalDeviceRec.m_eCommsMode
        Case cExternalDevicesRec.eCommsMode.eNONE
          m_objProximityData.m_bPortOpened = False
        Case cExternalDevicesRec.eCommsMode.eKeyboard
          m_objProximityData.m_bPortOpened = True
        ' The A8 reader counts as opened without a port. Its input is picked up by the instance's
        ' raw-keyboard filters in cKeyboardInstance.OpenInstance.
        Case cExternalDevicesRec.eCommsMode.eA8ProximityReader
          m_objProximityData.m_bPortOpened = True
        Case Else
          ' Every other mode, including ones this file never lists, goes to OpenProximityPort,
          ' which opens the reader unless the mode is eNONE.
          m_objProximityData.m_bPortOpened = OpenProximityPort(m_objProximityData.m_objExternalDeviceRec, m_objProximityData.m_szOpenError)
      End Select
      If m_objProximityData.m_bPortOpened = False Then
        objResult.m_szProximityOpenError = m_objProximityData.m_szOpenError
      Else
        objResult.m_szProximityOpenError = String.Empty
      End If
      For Each oEntry As Object In m_arrInstances
        objDictionaryEntry = CType(oEntry, DictionaryEntry)
        CType(objDictionaryEntry.Value, cKeyboardInstance).ProximityCommsMode = m_objProximityData.m_objExternalDeviceRec.m_eCommsMode
      Next
    End If
    Return objResult
  End Function

  ''' <summary>
  ''' Closes every device group, then closes and forgets every instance. Passing True skips the
  ''' up-to-10.5 second waits for reader threads to stop.
  ''' </summary>
  Public Shared Sub Close(ByVal bAppExit As Boolean)
    CloseMagSwipePorts(bAppExit)
    CloseDallasPorts(bAppExit)
    CloseScanner1Ports(bAppExit)
    CloseScanner2Ports(bAppExit)
    CloseProximityPorts(bAppExit)
    Dim objDictionaryEntry As DictionaryEntry

    ' Instances are closed only after all ports are down, so no reader thread can route a packet
    ' to an instance being torn down.
    For Each oEntry As Object In m_arrInstances
      objDictionaryEntry = CType(oEntry, DictionaryEntry)
      CType(objDictionaryEntry.Value, cKeyboardInstance).CloseInstance()
    Next
    m_arrInstances.Clear()
  End Sub


  ''' <summary>
  ''' Driver scans go through the same routing as the polled devices, as scanner packets for the
  ''' current instance. Scanners 1 and 2 cannot be told apart.
  ''' </summary>
  Private Shared Sub m_objHoneyWellScanner1_OnScanBarcode(ByVal sender As Object, ByVal e As HoneywellDriver.cHoneywellDriver.ScanEventArgs) Handles m_objHoneyWellScanner1.OnScanBarcode
    Instance_OnPacketRecieved(cKeyboardWedge.ReaderTypes.eScanner, e.BarCode, String.Empty, String.Empty)
  End Sub

  ''' <summary>
  ''' Proximity card text is raised as a single-track eProximityReader packet to the current
  ''' instance.
  ''' </summary>
  Private Shared Sub m_objProxReader_OnCardData(ByVal sender As Object, ByVal szCardData As String) Handles m_objProximityReader.OnCardRead
    Instance_OnPacketRecieved(cKeyboardWedge.ReaderTypes.eProximityReader, szCardData, String.Empty, String.Empty)
  End Sub

  Private Shared Sub m_objHoneyWellScanner2_OnScanBarcode(ByVal sender As Object, ByVal e As HoneywellDriver.cHoneywellDriver.ScanEventArgs) Handles m_objHoneyWellScanner2.OnScanBarcode
    Instance_OnPacketRecieved(cKeyboardWedge.ReaderTypes.eScanner, e.BarCode, String.Empty, String.Empty)
  End Sub

  ''' <summary>
  ''' Carries one typed character from the wedge's OnKeyPress event.
  ''' </summary>
  Public Class KeyPressEventArgs
    Inherits System.EventArgs

    Private m_ch As Char

    Public ReadOnly Property GetChar() As Char
      Get
        Return m_ch
      End Get
    End Property
    Public Sub New(ByVal ch As Char)
      m_ch = ch
    End Sub
  End Class

  ''' <summary>
  ''' Carries input the wedge could not match to a device. A Nothing value reads back as the empty
  ''' string.
  ''' </summary>
  Public Class UnHandledDataEventArgs
    Inherits System.EventArgs

    Private m_szData As String = String.Empty

    Public ReadOnly Property UnhandledData() As String
      Get
        If m_szData Is Nothing = True Then
          Return String.Empty
        Else
          Return m_szData
        End If
      End Get
    End Property
    Public Sub New(ByVal szData As String)
      m_szData = szData
    End Sub
  End Class

  ''' <summary>
  ''' One device read: its reader type and up to three track strings. Scanner, Dallas and proximity
  ''' reads use only track 1.
  ''' </summary>
  Public Class PacketRecievedEventArgs
    Inherits System.EventArgs

    Private m_eSwipeType As cKeyboardWedge.ReaderTypes
    Private m_szTrack1Data As String = String.Empty
    Private m_szTrack2Data As String = String.Empty
    Private m_szTrack3Data As String = String.Empty

    Public ReadOnly Property SwipeType() As cKeyboardWedge.ReaderTypes
      Get
        Return m_eSwipeType
      End Get
    End Property

    ''' <summary>
    ''' Default indexed property taking tracks 1 to 3. Any other index reads as empty and writes are
    ''' ignored, and Nothing is always turned into the empty string.
    ''' </summary>
    Default Public Property TrackData(ByVal iTrack As Integer) As String
      Get
        Dim szVal As String = String.Empty

        Select Case iTrack
          Case 1
            szVal = Me.m_szTrack1Data
          Case 2
            szVal = Me.m_szTrack2Data
          Case 3
            szVal = Me.m_szTrack3Data
        End Select
        If szVal Is Nothing = True Then
          Return String.Empty
        Else
          Return szVal
        End If
      End Get
      Set(ByVal szVal As String)
        If szVal Is Nothing = True Then
          szVal = String.Empty
        End If
        Select Case iTrack
          Case 1
            m_szTrack1Data = szVal
          Case 2
            m_szTrack2Data = szVal
          Case 3
            m_szTrack3Data = szVal
        End Select
      End Set
    End Property

    ''' <summary>
    ''' Pulls a card number: from track 1's caret-separated fields when it starts with "B",
    ''' otherwise the part before "=" in track 2. For "B4000123412341234^NAME^..." the first field
    ''' without its "B" gives "4000123412341234".
    ''' </summary>
    Public ReadOnly Property NoneTypeOffset() As String
      Get
        Dim szVal As String = String.Empty

        If Me.TrackData(1).Length > 1 Then
          Dim arrParts() As String = Me.TrackData(1).Split("^"c)
          If arrParts.Length > 0 Then
            For Each szPart As String In arrParts
              ' The "B" test looks at track 1's first character, not the part's. Every part longer
              ' than 2 is taken minus its first character until one gives at least 16 characters,
              ' so a shorter first field can be replaced by a later one.
              If szPart.Length > 2 AndAlso Mid(m_szTrack1Data, 1, 1) = "B" Then
                szVal = Mid(szPart, 2)
                If szVal.Length >= 16 Then
                  Exit For
                End If
              End If
            Next
          End If
        End If
        ' Used only when track 1 gave nothing. It needs exactly one "=" in track 2, so
        ' ";1234=5678?" gives ";1234" while data with two "=" gives empty.
        If szVal.Length = 0 AndAlso Me.TrackData(2).Length > 1 Then
          Dim arrTrack2() As String = Me.TrackData(2).Split("="c)
          If arrTrack2.Length = 2 Then
            szVal = arrTrack2(0)
          End If
        End If
        Return szVal
      End Get
    End Property

    Public Sub New(ByVal eSwipeType As cKeyboardWedge.ReaderTypes, ByVal szTrack1Data As String, ByVal szTrack2Data As String, ByVal szTrack3Data As String)
      Me.m_eSwipeType = eSwipeType
      Me.m_szTrack1Data = szTrack1Data
      Me.m_szTrack2Data = szTrack2Data
      Me.m_szTrack3Data = szTrack3Data
    End Sub

  End Class

  ''' <summary>
  ''' Per-form receiver of input. It parses keyboard-wedge keystrokes and raw-keyboard input,
  ''' accepts device packets routed from the shared readers, and raises all of them as events on the
  ''' form's UI thread.
  ''' </summary>
  Public Class cKeyboardInstance
    Public Event OnPacketRecieved(ByVal sender As Object, ByVal e As PacketRecievedEventArgs)
    Public Event OnBufferCleared(ByVal sender As Object, ByVal e As EventArgs)
    Public Event OnKeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
    Public Event OnUnhandledData(ByVal sender As Object, ByVal e As UnHandledDataEventArgs)

    Private Delegate Sub DelegateSafeRaiseEventOnPacketRecieved(ByVal sender As Object, ByVal e As PacketRecievedEventArgs)
    Private Delegate Sub DelegateSafeRaiseEventOnBufferCleared(ByVal sender As Object, ByVal e As EventArgs)
    Private Delegate Sub DelegateSafeRaiseEventOnKeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
    Private Delegate Sub DelegateSafeRaiseEventOnUnHandledData(ByVal sender As Object, ByVal e As UnHandledDataEventArgs)

    ''' <summary>
    ''' Called on reader threads. When the form needs invoking, it calls itself again through a
    ''' blocking Invoke, so the event is raised on the UI thread. Invoke errors, such as a disposed
    ''' form, are swallowed and the packet is lost.
    ''' </summary>
    Public Sub SafeRaiseEventOnPacketRecieved(ByVal sender As Object, ByVal e As PacketRecievedEventArgs)
      If Me.BaseForm Is Nothing = False Then
        If Me.BaseForm.InvokeRequired = True Then
          Dim objDelegate As New DelegateSafeRaiseEventOnPacketRecieved(AddressOf SafeRaiseEventOnPacketRecieved)

          Try
            Me.BaseForm.Invoke(objDelegate, New Object() {sender, e})
          Catch ex As Exception
          End Try
        Else
          ' SuspendEvents is checked only on the raising thread, and only this event honours it.
          ' Key presses, unhandled data and buffer-cleared events are always raised.
          If Me.SuspendEvents = False Then
            RaiseEvent OnPacketRecieved(sender, e)
          End If
        End If
      Else
        If Me.SuspendEvents = False Then
          RaiseEvent OnPacketRecieved(sender, e)
        End If
      End If
    End Sub

    Private m_szInstanceGUID As String = String.Empty
    Private m_szPreviousInstanceGUID As String = String.Empty

    ''' <summary>
    ''' Set only by CloseInstance and OpenInstance. The shared OpenInstance and CloseInstance read
    ''' it to decide which instances to close or reopen.
    ''' </summary>
    Private m_bInstanceclosed As Boolean
    Private WithEvents m_objBaseForm As Form
    Private m_bInstanceOpened As Boolean
    Private m_bSupportVerifone As Boolean

    Private m_bSuspendEvents As Boolean

    ''' <summary>
    ''' Each instance gets a new GUID, which is its key in the shared instance table.
    ''' </summary>
    Public Sub New()
      MyBase.New()
      m_szInstanceGUID = Guid.NewGuid.ToString
      m_bInstanceclosed = False
      m_bInstanceOpened = False
      m_bSupportVerifone = False
      m_bSuspendEvents = False
    End Sub
    ''' <summary>
    ''' Resolves a read to a clerk. It asks cMagCardConfig for the card type, picks the code to look
    ''' up, then searches by swipe card or Dallas code depending on the reader type.
    ''' </summary>
    Public Function GetClerk(ByVal eSwipeType As cKeyboardWedge.ReaderTypes, _
                             ByVal szTrack1Data As String, _
                             ByVal szTrack2Data As String, _
                             ByVal szTrack3Data As String, _
                             ByVal objThisEcr As cECRRec _
                             ) As cGetClerkResult
      Dim objReturnVal As New cGetClerkResult
      Dim szError As String = String.Empty
      Dim objClerk As New cClerk
      Dim szReturnCardType As String = String.Empty
      Dim szData As String = String.Empty
      Dim objMagCardConfig As New cMagCardConfig

      Select Case eSwipeType
        ' Key removal returns the default result: no clerk, no error and "0".
        Case cKeyboardWedge.ReaderTypes.eDallasKeyOff
          Return objReturnVal
        Case Else
          Select Case objMagCardConfig.GetCardType(m_szAppPath, eSwipeType, szTrack1Data, szTrack2Data, szTrack3Data, objThisEcr, cMagCardConfig.eNumCardTypes.eNone).m_eCardType
            ' An unrecognised card falls back to the first non-empty track, in the order 1, 2, 3.
            ' The track strings must not be Nothing, since their Length is read.
            Case cMagCardConfig.eNumCardTypes.eNone
              If szData.Length = 0 Then
                If szTrack1Data.Length > 0 Then
                  szData = szTrack1Data
                End If
              End If
              If szData.Length = 0 Then
                If szTrack2Data.Length > 0 Then
                  szData = szTrack2Data
                End If
              End If
              If szData.Length = 0 Then
                If szTrack3Data.Length > 0 Then
                  szData = szTrack3Data
                End If
              End If
            Case cMagCardConfig.eNumCardTypes.eClerkLogon
              ' A recognised clerk-logon card uses the code that cMagCardConfig extracted, not the
              ' raw track.
              szData = objMagCardConfig.OffsetString
            Case Else
              szError = cUsrTxt.Txt("Card Is Not A Clerk Card")
          End Select
          ' With no error but no data, for example all three tracks empty, the result carries
          ' neither clerk nor error.
          If szError.Length = 0 Then
            If szData.Length > 0 Then
              ' Scanner reads are looked up as swipe card codes. Proximity and other types have no
              ' lookup, so they always end in the "Unknown Type" error below.
              Select Case eSwipeType
                Case cKeyboardWedge.ReaderTypes.eMagCard
                  objReturnVal.m_objClerk = objClerk.FindClerkBySwipeCardCode(szData)
                Case cKeyboardWedge.ReaderTypes.eDallasKeyOn
                  objReturnVal.m_objClerk = objClerk.FindClerkByDallasCode(szData)
                Case cKeyboardWedge.ReaderTypes.eScanner
                  objReturnVal.m_objClerk = objClerk.FindClerkBySwipeCardCode(szData)
              End Select
              If objReturnVal.m_objClerk Is Nothing = False Then
                objReturnVal.m_szReturnString = CStr(objReturnVal.m_objClerk.ClerkID)
              Else
                Select Case eSwipeType
                  Case cKeyboardWedge.ReaderTypes.eMagCard
                    szError = cUsrTxt.Txt("Card") & " " & szData & " " & cUsrTxt.Txt("Not Found")
                  Case cKeyboardWedge.ReaderTypes.eDallasKeyOn
                    szError = cUsrTxt.Txt("Dallas Code") & " " & szData & " " & cUsrTxt.Txt("Not Found")
                  Case cKeyboardWedge.ReaderTypes.eScanner
                    szError = cUsrTxt.Txt("Card") & " " & szData & " " & cUsrTxt.Txt("Not Found")
                  Case Else
                    szError = cUsrTxt.Txt("Unknown Type") & " " & eSwipeType.ToString
                End Select
                objReturnVal.m_szError = szError
              End If
            End If
          Else
            objReturnVal.m_szError = szError
          End If
          Return objReturnVal
      End Select
    End Function

    ''' <summary>
    ''' Passes a raw serial block (from MSRSerialReadThread) straight to this instance's keyboard
    ''' wedge parser.
    ''' </summary>
    Public Sub ProcessStream(ByVal szStream As String, ByVal bClearIfNotHandled As Boolean, ByVal bFromSerial As Boolean)
      m_objKeyboardData.ProcessStream(szStream, bClearIfNotHandled, bFromSerial)
    End Sub

    ''' <summary>
    ''' The wedge parses keystroke and serial streams into packets. Its events are re-raised through
    ''' the Safe methods so they reach the form's thread.
    ''' </summary>
    Private WithEvents m_objKeyboardData As New cKeyboardWedge
    Private WithEvents m_objRawKeyboard As New cRawKeyboardInput

    ''' <summary>
    ''' The four wedge handlers below only forward to the matching SafeRaise method, so every event
    ''' leaves this class on the form's thread.
    ''' </summary>
    Private Sub m_objKeyboardData_OnBufferCleared(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_objKeyboardData.OnBufferCleared
      Me.SafeRaiseEventOnBufferCleared(sender, e)
    End Sub

    Private Sub m_objKeyboardData_OnKeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles m_objKeyboardData.OnKeyPress
      Me.SafeRaiseEventOnKeyPress(sender, e)
    End Sub

    Private Sub m_objKeyboardData_OnUnHandledData(ByVal sender As Object, ByVal e As cKeyboardInput.UnHandledDataEventArgs) Handles m_objKeyboardData.OnUnHandledData
      Me.SafeRaiseEventOnUnhandledData(sender, e)
    End Sub

    Private Sub m_objKeyboardData_OnPacketRecieved(ByVal sender As Object, ByVal e As cKeyboardInput.PacketRecievedEventArgs) Handles m_objKeyboardData.OnPacketRecieved
      Me.SafeRaiseEventOnPacketRecieved(sender, e)
    End Sub

    ''' <summary>
    ''' While True, packet events are dropped rather than queued.
    ''' </summary>
    Public Property SuspendEvents() As Boolean
      Get
        Return m_bSuspendEvents
      End Get
      Set(ByVal Value As Boolean)
        m_bSuspendEvents = Value
      End Set
    End Property

    ''' <summary>
    ''' Holding the Print key on the form starts a driver scan on any scanner that has one and is
    ''' idle, and marks the key handled so the form does not see it.
    ''' </summary>
    Private Sub m_objBaseForm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles m_objBaseForm.KeyDown
      ' Sleep(0) only yields the rest of the time slice before the driver calls.
      Thread.Sleep(0)
      Try
        If m_objHoneyWellScanner1 Is Nothing = False Then
          ' Both scanners react to the same key, so with two drivers one press starts both.
          If e.KeyCode = Keys.Print Then
            If m_objHoneyWellScanner1.InScan = False Then
              m_objHoneyWellScanner1.ScanBarcode()
            End If
            e.Handled = True
          End If
        End If
      Catch ex As Exception
      End Try
      Try
        If m_objHoneyWellScanner2 Is Nothing = False Then
          If e.KeyCode = Keys.Print Then
            If m_objHoneyWellScanner2.InScan = False Then
              m_objHoneyWellScanner2.ScanBarcode()
            End If
            e.Handled = True
          End If
        End If
      Catch ex As Exception
      End Try
    End Sub

    ''' <summary>
    ''' Releasing the Print key cancels any driver scan still in progress, so a scan lasts only
    ''' while the key is held.
    ''' </summary>
    Private Sub m_objBaseForm_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles m_objBaseForm.KeyUp
      Thread.Sleep(0)
      Try
        If m_objHoneyWellScanner1 Is Nothing = False Then
          If e.KeyCode = Keys.Print Then
            If m_objHoneyWellScanner1.InScan = True Then
              m_objHoneyWellScanner1.CancelScanBarcode()
            End If
            e.Handled = True
          End If
        End If
      Catch ex As Exception
      End Try
      Try
        If m_objHoneyWellScanner2 Is Nothing = False Then
          If e.KeyCode = Keys.Print Then
            If m_objHoneyWellScanner2.InScan = True Then
              m_objHoneyWellScanner2.CancelScanBarcode()
            End If
            e.Handled = True
          End If
        End If
      Catch ex As Exception
      End Try
    End Sub

    ''' <summary>
    ''' Reads the raw keyboard's key-down flag. AddData refuses keystrokes while it is True.
    ''' </summary>
    Public ReadOnly Property IsKeyDown() As Boolean
      Get
        If m_objRawKeyboard Is Nothing = False Then
          Return m_objRawKeyboard.m_IsKeyDown
        Else
          Return False
        End If
      End Get
    End Property

    Public Property InstanceOpened() As Boolean
      Get
        Return m_bInstanceOpened
      End Get
      Set(ByVal Value As Boolean)
        m_bInstanceOpened = Value
      End Set
    End Property

    ''' <summary>
    ''' WM_INPUT is the Win32 raw-input message.
    ''' </summary>
    Private Const WM_INPUT As Integer = &HFF
    ''' <summary>
    ''' Meant to be called from the form's own WndProc. It returns True only when the raw keyboard
    ''' handled a WM_INPUT message, and every other message returns False.
    ''' </summary>
    Public Function WndProc(ByRef m As System.Windows.Forms.Message) As Boolean
      Dim bVal As Boolean = False

      Select Case m.Msg
        Case WM_INPUT
          If m_objRawKeyboard Is Nothing = False Then
            bVal = m_objRawKeyboard.ProcessMessage(m)
          End If
        Case Else
      End Select

      Return bVal
    End Function

    Public Property SupportVerifone() As Boolean
      Get
        Return m_bSupportVerifone
      End Get
      Set(ByVal Value As Boolean)
        m_bSupportVerifone = Value
      End Set
    End Property

    ''' <summary>
    ''' Clears the wedge's partial buffer so a half-typed read is not joined to the next one.
    ''' </summary>
    Public Sub Flush()
      If m_objKeyboardData Is Nothing = False Then
        m_objKeyboardData.Flush()
      End If
    End Sub

    ''' <summary>
    ''' The comms-mode properties below are stored in the wedge, which uses them to decide how to
    ''' read the keystrokes it receives.
    ''' </summary>
    Public Property Scanner1CommsMode() As cExternalDevicesRec.eCommsMode
      Get
        Return m_objKeyboardData.Scanner1CommsMode
      End Get
      Set(ByVal Value As cExternalDevicesRec.eCommsMode)
        m_objKeyboardData.Scanner1CommsMode = Value
      End Set
    End Property

    Public Property Scanner2CommsMode() As cExternalDevicesRec.eCommsMode
      Get
        Return m_objKeyboardData.Scanner2CommsMode
      End Get
      Set(ByVal Value As cExternalDevicesRec.eCommsMode)
        m_objKeyboardData.Scanner2CommsMode = Value
      End Set
    End Property

    Public Property DallasCommsMode() As cExternalDevicesRec.eCommsMode
      Get
        Return m_objKeyboardData.DallasCommsMode
      End Get
      Set(ByVal Value As cExternalDevicesRec.eCommsMode)
        m_objKeyboardData.DallasCommsMode = Value
      End Set
    End Property

    Public Property MSRCommsMode() As cExternalDevicesRec.eCommsMode
      Get
        Return m_objKeyboardData.MSRCommsMode
      End Get
      Set(ByVal Value As cExternalDevicesRec.eCommsMode)
        m_objKeyboardData.MSRCommsMode = Value
      End Set
    End Property

    Public Property ProximityCommsMode() As cExternalDevicesRec.eCommsMode
      Get
        Return m_objKeyboardData.ProximityCommsMode
      End Get
      Set(ByVal Value As cExternalDevicesRec.eCommsMode)
        m_objKeyboardData.ProximityCommsMode = Value
      End Set
    End Property

    Public Property ProximityReadCardSerialAsHex() As Boolean
      Get
        Return m_objKeyboardData.ProximityReadCardSerialAsHex
      End Get
      Set(ByVal Value As Boolean)
        m_objKeyboardData.ProximityReadCardSerialAsHex = Value
      End Set
    End Property

    ''' <summary>
    ''' Same UI-thread marshalling as SafeRaiseEventOnPacketRecieved, without the SuspendEvents
    ''' check.
    ''' </summary>
    Public Sub SafeRaiseEventOnKeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
      If Me.BaseForm Is Nothing = False Then
        If Me.BaseForm.InvokeRequired = True Then
          Dim objDelegate As New DelegateSafeRaiseEventOnKeyPress(AddressOf SafeRaiseEventOnKeyPress)

          Try
            Me.BaseForm.Invoke(objDelegate, New Object() {sender, e})
          Catch ex As Exception
          End Try
        Else
          RaiseEvent OnKeyPress(sender, e)
        End If
      Else
        RaiseEvent OnKeyPress(sender, e)
      End If
    End Sub

    ''' <summary>
    ''' Same marshalling for unhandled wedge data.
    ''' </summary>
    Public Sub SafeRaiseEventOnUnhandledData(ByVal sender As Object, ByVal e As UnHandledDataEventArgs)
      If Me.BaseForm Is Nothing = False Then
        If Me.BaseForm.InvokeRequired = True Then
          Dim objDelegate As New DelegateSafeRaiseEventOnUnHandledData(AddressOf SafeRaiseEventOnUnhandledData)

          Try
            Me.BaseForm.Invoke(objDelegate, New Object() {sender, e})
          Catch ex As Exception
          End Try
        Else
          RaiseEvent OnUnhandledData(sender, e)
        End If
      Else
        RaiseEvent OnUnhandledData(sender, e)
      End If
    End Sub

    ''' <summary>
    ''' Same marshalling for the wedge's buffer-cleared notice.
    ''' </summary>
    Public Sub SafeRaiseEventOnBufferCleared(ByVal sender As Object, ByVal e As EventArgs)
      If Me.BaseForm Is Nothing = False Then
        If Me.BaseForm.InvokeRequired = True Then
          Dim objDelegate As New DelegateSafeRaiseEventOnBufferCleared(AddressOf SafeRaiseEventOnBufferCleared)

          Try
            Me.BaseForm.Invoke(objDelegate, New Object() {sender, e})
          Catch ex As Exception
          End Try
        Else
          RaiseEvent OnBufferCleared(sender, e)
        End If
      Else
        RaiseEvent OnBufferCleared(sender, e)
      End If
    End Sub

    ''' <summary>
    ''' Gives a form key press to the wedge only while the instance is open and the raw keyboard has
    ''' no key down. The return value tells the form whether the key was taken.
    ''' </summary>
    Public Function AddData(ByVal e As System.Windows.Forms.KeyPressEventArgs) As Boolean
      Dim bItemAdded As Boolean = False

      If Me.InstanceOpened = True AndAlso Me.IsKeyDown = False Then
        m_objKeyboardData.Data = e
        bItemAdded = True
      End If
      Return bItemAdded
    End Function

    Public Sub ProcessString(ByVal szData As String)
      m_objKeyboardData.ProcessString(szData)
    End Sub

    ''' <summary>
    ''' m_objBaseForm is WithEvents, so setting this moves the Print-key KeyDown and KeyUp hooks to
    ''' the new form. Marshalling and raw-input registration both rely on it.
    ''' </summary>
    Public Property BaseForm() As Form
      Get
        Return m_objBaseForm
      End Get
      Set(ByVal Value As Form)
        m_objBaseForm = Value
      End Set
    End Property

    ''' <summary>
    ''' A complete raw-keyboard read (such as an A8 proximity card) is turned into a packet and
    ''' raised like any device packet.
    ''' </summary>
    Private Sub m_objRawKeyboard_OnBuffer(ByVal sender As Object, ByVal e As cRawKeyboardInput.KeyBufferEventArgs) Handles m_objRawKeyboard.OnBuffer
      Dim objEventArgs As cKeyboardInput.PacketRecievedEventArgs = New cKeyboardInput.PacketRecievedEventArgs(e.DeviceType, e.Track1, e.Track2, e.Track3)

      SafeRaiseEventOnPacketRecieved(sender, objEventArgs)
    End Sub

    ''' <summary>
    ''' Key in the shared instance table. Changing it after OpenInstance has registered the instance
    ''' breaks the lookup by GUID.
    ''' </summary>
    Public Property InstanceGUID() As String
      Get
        Return m_szInstanceGUID
      End Get
      Set(ByVal Value As String)
        m_szInstanceGUID = Value
      End Set
    End Property

    Public Property PreviousInstanceGUID() As String
      Get
        If m_szPreviousInstanceGUID Is Nothing = True Then
          Return String.Empty
        Else
          Return m_szPreviousInstanceGUID
        End If
      End Get
      Set(ByVal Value As String)
        m_szPreviousInstanceGUID = Value
      End Set
    End Property

    ''' <summary>
    ''' True after CloseInstance and False again after OpenInstance, so it tells the shared routines
    ''' which instances to reopen.
    ''' </summary>
    Public ReadOnly Property InstanceClosed() As Boolean
      Get
        Return m_bInstanceclosed
      End Get
    End Property

    ''' <summary>
    ''' Closes the wedge and the raw keyboard and marks the instance closed. The instance stays
    ''' registered and can be reopened.
    ''' </summary>
    Public Sub CloseInstance()
      m_objKeyboardData.Close(False)
      m_objRawKeyboard.Close()
      m_bInstanceclosed = True
    End Sub

    ''' <summary>
    ''' Opens the wedge under this GUID. With the A8 proximity mode it also registers the two
    ''' raw-keyboard filters ended by CR and opens raw input on the form's handle. In every other
    ''' mode it removes those filters.
    ''' </summary>
    Public Sub OpenInstance()
      m_bInstanceclosed = False
      m_objKeyboardData.Open(Me.InstanceGUID, m_szAppPath)
      If Me.ProximityCommsMode = cExternalDevicesRec.eCommsMode.eA8ProximityReader Then
        ' The device identifiers are passed through unchanged, along with the hex setting that
        ' Open copied from the proximity record.
        m_objRawKeyboard.AddFilter("5131", "2007", cKeyboardWedge.ReaderTypes.eProximityReader, vbCr, True, cLog.eLogType.eProximityReader, ProximityReadCardSerialAsHex)
        m_objRawKeyboard.AddFilter("FFFF", "0035", cKeyboardWedge.ReaderTypes.eProximityReader, vbCr, True, cLog.eLogType.eProximityReader, ProximityReadCardSerialAsHex)
        If m_objRawKeyboard.IsOpen = False Then
          ' Needs BaseForm to be set, since its Handle is read. The shared OpenInstance sets it
          ' before calling this. Raw input is opened only once and stays open across reopens.
          m_objRawKeyboard.Open(m_objBaseForm.Handle, m_szInstanceGUID, m_szAppPath)
        End If
      Else
        ' Removing the filters in the other modes means a mode change made through Open takes
        ' effect on the next reopen.
        Me.m_objRawKeyboard.RemoveFilter("5131", "2007")
        Me.m_objRawKeyboard.RemoveFilter("FFFF", "0035")
      End If
    End Sub

  End Class

End Class
