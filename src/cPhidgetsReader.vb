' Drives one RFID reader through the RFID wrapper and reports new tag readings through onCardData.
' ConnectToReader creates, configures and opens the device, then starts a background thread
' running MonitorConnection, which polls GetCardData in a loop. CloseReader stops that loop
' through the shared _MonitorRunning flag and drops the device. Handlers of onCardData run on the
' monitor thread.
Imports System.Threading

Public Class cPhidgetsReader
  Private m_objLastCardData As cProximityReaders.cGetCardDataResult = Nothing

  'Device Variables
  Private m_objDevice As RFID = Nothing

  ''' <summary>
  ''' Read by the monitor thread; clearing it ends MonitorConnection at its next loop check.
  ''' </summary>
  Private _MonitorRunning As Boolean = False
  Private _MonitorThread As Thread = Nothing

  Private _szAppPath As String = String.Empty

  Private m_bBeepOnRead As Boolean

  Public Event onCardData(ByVal sender As Object, ByVal cardData As cProximityReaders.cGetCardDataResult)

  Public Sub New(ByVal szAppPath As String, ByVal bBeepOnRead As Boolean)
    _szAppPath = szAppPath

    m_bBeepOnRead = bBeepOnRead
  End Sub

  ''' <summary>
  ''' Does not wait for the monitor thread; close errors are ignored, and dropping m_objDevice makes
  ''' the next ConnectToReader create a new handle.
  ''' </summary>
  Public Sub CloseReader()
    _MonitorRunning = False

    If Not m_objDevice Is Nothing Then
      Try
        If m_objDevice.Attached Then
          m_objDevice.Close()
        End If
      Catch ex As Exception

      End Try

      m_objDevice = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Creates and configures the device only when none exists. On any failure CloseReader runs, so a
  ''' retry starts fresh, and on success the monitor thread starts.
  ''' </summary>
  Public Function ConnectToReader(ByVal objExternalDeviceRec As cExternalDevicesRec) As cProximityReaders.cConnectResult
    Dim objConnectResult As cProximityReaders.cConnectResult = New cProximityReaders.cConnectResult()

    Try
      If m_objDevice Is Nothing Then
        m_objDevice = New RFID()

        objConnectResult.m_bError = Not m_objDevice.CreateHandle(objConnectResult.m_szError)

        If Not objConnectResult.m_bError Then
          m_objDevice.Channel = 0
          m_objDevice.DeviceSerialNumber = -1
          m_objDevice.HubPort = 0
          m_objDevice.IsHubPortDevice = False
          m_objDevice.IsLocal = True
          m_objDevice.TagAsHex = objExternalDeviceRec.m_bCardTagAsHex
        End If
      End If

      If Not objConnectResult.m_bError Then
        If m_objDevice.Open(objConnectResult.m_szError) = False Then
          objConnectResult.m_bError = True
        Else
          objConnectResult.m_bError = False
          objConnectResult.m_szError = String.Empty
        End If
      End If

    Catch ex As Exception
      objConnectResult.m_bError = True
      objConnectResult.m_szError = "Failed To Open Proximity Reader: " & ex.Message
    End Try

    If objConnectResult.m_bError = False Then
      StartMonitor()
    Else
      CloseReader()
    End If

    Return objConnectResult
  End Function

  Public Sub MonitorConnection()
    _MonitorRunning = True

    ' Holds the previous AllTrackData; since an empty reading replaces it, readings "15", "15",
    ' "", "15" raise the event on the first and fourth polls only.
    Dim szLastSwipeCardTime As String = ""

    cLog.Log(_szAppPath, cLog.eLogType.eProximityReader, "MonitorConnection Start")

    Try
      Do While _MonitorRunning

        Dim objGetCardDataResult As cProximityReaders.cGetCardDataResult = GetCardData(m_bBeepOnRead)

        If objGetCardDataResult.m_bError = False Then
          If szLastSwipeCardTime <> objGetCardDataResult.AllTrackData Then
            If objGetCardDataResult.AllTrackData.Length > 0 Then
              RaiseEvent onCardData(Me, objGetCardDataResult)
            End If

            szLastSwipeCardTime = objGetCardDataResult.AllTrackData
          End If
        End If
      Loop
    Catch ex As Exception
      ' Exit on error.
    Finally
      cLog.Log(_szAppPath, cLog.eLogType.eProximityReader, "MonitorConnection End")
      _MonitorRunning = False
    End Try
  End Sub

  ''' <summary>
  ''' If an earlier thread's flag is cleared, Join waits for that loop to end before a new thread
  ''' starts.
  ''' </summary>
  Private Sub StartMonitor()
    If _MonitorThread IsNot Nothing AndAlso Not _MonitorRunning Then
      _MonitorThread.Join()
    End If
    If _MonitorThread Is Nothing OrElse Not _MonitorThread.IsAlive Then
      _MonitorThread = New Thread(AddressOf MonitorConnection)
      _MonitorRunning = True
      _MonitorThread.Start()
    End If
  End Sub

  ''' <summary>
  ''' Drops the first two characters and parses the rest as hexadecimal, so "AB0F" gives "15". Short
  ''' input, unparsable text and results of zero or below come back unchanged, and Nothing becomes
  ''' an empty string.
  ''' </summary>
  Private Function ConvertHexToNo(ByVal szHex As String) As String
    If szHex Is Nothing = False Then
      If szHex.Length > 2 Then
        Dim szNumberPart As String = Mid(szHex, 3)
        Dim nNumber As Integer

        Try
          nNumber = Integer.Parse(szNumberPart, Globalization.NumberStyles.HexNumber)
        Catch ex As Exception
          nNumber = -1
        End Try

        If nNumber > 0 Then
          szHex = nNumber
        End If

        Return szHex
      Else
        Return szHex
      End If
    End If

    Return String.Empty
  End Function

  ''' <summary>
  ''' The result stays as constructed when there is no device or it is not attached. Exceptions go
  ''' to m_bError and m_szError, and only error-free results are kept in m_objLastCardData.
  ''' </summary>
  Private Function GetCardData(ByVal bBeepOnRead As Boolean) As cProximityReaders.cGetCardDataResult
    Dim objGetCardDataResult As cProximityReaders.cGetCardDataResult = New cProximityReaders.cGetCardDataResult()

    If Not m_objDevice Is Nothing Then
      Dim objTag As RFID.RFIDTag

      Try
        If m_objDevice.Attached = True Then
          If m_objDevice.TagPresent = True Then
            objTag = m_objDevice.GetLastTag()

            If m_objDevice.TagAsHex = True Then
              objGetCardDataResult(1) = objTag.TagString
            Else
              objGetCardDataResult(1) = ConvertHexToNo(objTag.TagString)
            End If
          Else
            objGetCardDataResult(1) = String.Empty
          End If
        End If
      Catch ex As Exception
        objTag = New RFID.RFIDTag
        objGetCardDataResult.m_bError = True
        objGetCardDataResult.m_szError = ex.Message
      End Try
    End If

    If objGetCardDataResult.m_bError = False Then
      m_objLastCardData = objGetCardDataResult
    End If

    Return objGetCardDataResult
  End Function
End Class
