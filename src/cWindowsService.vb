' Manages one Windows service, found by its service name: it installs and removes the service
' through native Service Control Manager calls, and reads its state and starts, stops or restarts
' it through ServiceController. The four name, display, path and dependency fields come from the
' constructor or the properties, and ServiceName is the key for every lookup. Install and
' uninstall open a manager handle and then a service handle, and close whatever they opened on
' each exit path. The control methods each create a short-lived ServiceController and probe it by
' reading ServiceName, then poll Status once a second after Refresh until the target state is
' reached or the wait runs out. WaitForStart reports each polled state through the
' ServiceStateChanged event.
Imports System.ServiceProcess
Imports System.Threading
Public Class cWindowsService
    ''' <summary>
    ''' Standard rights mask that the ALL_ACCESS values below build on.
    ''' </summary>
    Private Const STANDARD_RIGHTS_REQUIRED As Integer = &HF0000
    '
    Private Const SC_MANAGER_CONNECT As Integer = &H1
    ''' <summary>
    ''' Manager access flags for OpenSCManager; SC_MANAGER_ALL_ACCESS (&amp;HF003F) is &amp;HF0000
    ''' plus the six flags &amp;H1 through &amp;H20, which add up to &amp;H3F.
    ''' </summary>
    Private Const SC_MANAGER_CREATE_SERVICE As Integer = &H2
    Private Const SC_MANAGER_ENUMERATE_SERVICE As Integer = &H4
    Private Const SC_MANAGER_LOCK As Integer = &H8
    Private Const SC_MANAGER_QUERY_LOCK_STATUS As Integer = &H10
    Private Const SC_MANAGER_MODIFY_BOOT_CONFIG As Integer = &H20
    Private Const SC_MANAGER_ALL_ACCESS As Integer = &HF003F
    '
    Private Const SERVICE_QUERY_CONFIG As Integer = &H1
    Private Const SERVICE_CHANGE_CONFIG As Integer = &H2
    Private Const SERVICE_QUERY_STATUS As Integer = &H4
    Private Const SERVICE_ENUMERATE_DEPENDENTS As Integer = &H8
    Private Const SERVICE_START As Integer = &H10
    Private Const SERVICE_STOP As Integer = &H20
    Private Const SERVICE_PAUSE_CONTINUE As Integer = &H40
    Private Const SERVICE_INTERROGATE As Integer = &H80
    Private Const SERVICE_USER_DEFINED_CONTROL As Integer = &H100
    ''' <summary>
    ''' Per-service access flags; &amp;HF01FF is &amp;HF0000 plus the nine flags &amp;H1 through
    ''' &amp;H100, which add up to &amp;H1FF, so this grants every right listed above it.
    ''' </summary>
    Private Const SERVICE_ALL_ACCESS As Integer = &HF01FF
    '
    Private Const SERVICE_WIN32_OWN_PROCESS As Integer = &H10
    '
    Private Const SERVICE_AUTO_START As Integer = &H2
    '
    Private Const SERVICE_ERROR_NORMAL As Integer = &H1
    '
    Private m_szServiceName As String = "ServiceName"
    ''' <summary>
    ''' The constructor overwrites these initial values with its arguments.
    ''' </summary>
    Private m_szDisplayName As String = "Service Display Text"
    Private m_szEXELocation As String = String.Empty
    ''' <summary>
    ''' Holds a single dependency name, and InstallService turns it into a one-entry dependency
    ''' list; an empty or Nothing value installs the service with no dependencies.
    ''' </summary>
    Private m_szDependancy As String = String.Empty
    '
    '
    Public Event ServiceStateChanged(ByVal sender As Object, ByVal szState As String)
    '
    '
    Public Function InstallService() As Boolean
        '
        If ServiceInstalled() Then Return True
        '
        Dim hSCM As IntPtr
        ' A service that is already installed counts as success, so a repeat call creates nothing
        ' and leaves the existing path and display name as they are.
        Dim hService As IntPtr
        '
        hSCM = NativeMethods.OpenSCManager(Nothing, Nothing, SC_MANAGER_ALL_ACCESS)
        ' A zero handle means the manager could not be opened with full access, and no handle
        ' exists yet that would need closing.
        If hSCM = IntPtr.Zero Then Return False
        '
        Dim szDependancy As String = Nothing
        ' CreateService takes dependencies as a list of null-terminated names ending in an extra
        ' null, so Chr(0) is appended to the one name; for example "Dep" goes in as "Dep" &
        ' Chr(0).
        If m_szDependancy IsNot Nothing AndAlso m_szDependancy.Length > 0 Then
            szDependancy = m_szDependancy + Chr(0)
        End If
        '
        Dim szBinaryPath As String = m_szEXELocation
        ' Wraps the binary path in quotes so the service manager does not split a path containing
        ' spaces; a path that already starts with a quote, or an empty one, is passed through
        ' unchanged.
        If szBinaryPath IsNot Nothing AndAlso szBinaryPath.Length > 0 AndAlso Not szBinaryPath.StartsWith("""") Then
            szBinaryPath = """" & szBinaryPath & """"
        End If
        '
        hService = NativeMethods.CreateService(hSCM, ServiceName, DisplayName, SERVICE_ALL_ACCESS, SERVICE_WIN32_OWN_PROCESS, SERVICE_AUTO_START, SERVICE_ERROR_NORMAL, _
                                               szBinaryPath, Nothing, Nothing, szDependancy, Nothing, Nothing)
        '
        If hService = IntPtr.Zero Then
            ' The service handle is zero here, so only the manager handle needs closing.
            NativeMethods.CloseServiceHandle(hSCM)
            Return False
        End If
        '
        NativeMethods.CloseServiceHandle(hService)
        '
        NativeMethods.CloseServiceHandle(hSCM)
        '
        Return True
    End Function

    ''' <summary>
    ''' Checks for the service, stops it, then opens it and deletes it; a missing service is treated
    ''' as already uninstalled and returns True at once.
    ''' </summary>
    Public Function UninstallService() As Boolean
        Dim hSCM As IntPtr
        Dim hService As IntPtr
        '
        If Not (ServiceInstalled()) Then Return True
        ' Uses the private StopService, which waits up to about 121 seconds; when the stop times
        ' out or the probe fails, nothing is deleted.
        If Not (StopService()) Then Return False
        '
        hSCM = NativeMethods.OpenSCManager(Nothing, Nothing, SC_MANAGER_ALL_ACCESS)
        If hSCM = IntPtr.Zero Then
            Return False
        End If
        '
        hService = NativeMethods.OpenService(hSCM, ServiceName, SERVICE_ALL_ACCESS)
        ' On failure only the manager handle is open, so only it is closed.
        If hService = IntPtr.Zero Then
            NativeMethods.CloseServiceHandle(hSCM)
            Return False
        End If
        '
        If NativeMethods.DeleteService(hService) = False Then
            ' Both handles are closed before returning False, so a failed delete does not leave
            ' handles open.
            NativeMethods.CloseServiceHandle(hService)
            NativeMethods.CloseServiceHandle(hSCM)
            Return False
        End If
        ' DeleteService only marks the service for deletion; the service manager removes it once
        ' the open handles to it, these included, are closed.
        NativeMethods.CloseServiceHandle(hService)
        '
        NativeMethods.CloseServiceHandle(hSCM)
        '
        Return True
    End Function

    ''' <summary>
    ''' Looks for the name in the full list of services from GetServices, comparing names without
    ''' regard to case; if the listing throws, the result is False.
    ''' </summary>
    Public Function ServiceInstalled() As Boolean
        Dim oServices() As ServiceController
        '
        Try
            oServices = System.ServiceProcess.ServiceController.GetServices
        Catch Exception As Exception
            oServices = Nothing
        End Try
        '
        If oServices IsNot Nothing Then
            For Each oItem As ServiceController In oServices
                ' ServiceName is compared through ToLower, so a Nothing name throws here as soon
                ' as the list has any entry.
                If oItem.ServiceName.ToLower = ServiceName.ToLower Then
                    Return True
                End If
            Next
        End If
        '
        Return False
    End Function

    ''' <summary>
    ''' Returns Stopped both when the service is stopped and when it cannot be found, so a caller
    ''' cannot tell a missing service from a stopped one through this method.
    ''' </summary>
    Public Function ServiceState() As ServiceControllerStatus
        Dim oService As ServiceController = Nothing
        Dim eStatus As ServiceControllerStatus = ServiceControllerStatus.Stopped
        '
        Try
            oService = New ServiceController(ServiceName)
        Catch Exception As Exception
            oService = Nothing
        End Try
        '
        If oService IsNot Nothing Then
            '
            Dim szService As String = String.Empty
            Dim bContinue As Boolean = True
            '
            Try
                ' Reading ServiceName makes the controller look up the service, so this probe is
                ' where a missing service raises the exception that skips the status read.
                szService = oService.ServiceName
            Catch Exception As Exception
                bContinue = False
            End Try
            '
            If bContinue Then
                eStatus = oService.Status
            End If
            '
            oService.Dispose()
            ' The controller is disposed after each query, so every call opens a fresh one and
            ' sees the current state.
            oService = Nothing
        End If
        '
        Return eStatus
    End Function

    ''' <summary>
    ''' Only InstallService reads this, so changing it after the service is installed has no effect
    ''' on the service.
    ''' </summary>
    Public Property EXELocation() As String
        Get
            Return (m_szEXELocation)
        End Get
        Set(ByVal value As String)
            m_szEXELocation = value
        End Set
    End Property

    ''' <summary>
    ''' Read only by InstallService when the service is created.
    ''' </summary>
    Public Property Dependancy() As String
        Get
            Return (m_szDependancy)
        End Get
        Set(ByVal value As String)
            m_szDependancy = value
        End Set
    End Property

    Public Property DisplayName() As String
        Get
            Return (m_szDisplayName)
        End Get
        Set(ByVal value As String)
            m_szDisplayName = value
        End Set
    End Property

    ''' <summary>
    ''' Key for every lookup, control call and install in the class; changing it points the same
    ''' object at a different service.
    ''' </summary>
    Public Property ServiceName() As String
        Get
            Return (m_szServiceName)
        End Get
        Set(ByVal value As String)
            m_szServiceName = value
        End Set
    End Property

    ''' <summary>
    ''' Stops the service unless it is already Stopped, then starts it unless it is already Running,
    ''' waiting after each request. Each wait sleeps one second per round and gives up when the
    ''' counter passes 120, so it lasts at most about 121 seconds. It returns False only when a wait
    ''' times out or the probe fails; it returns True when the service cannot be found at
    ''' construction.
    ''' </summary>
    Public Function Restart() As Boolean
        Dim nCounter As Integer = 0
        Dim oService As ServiceController = Nothing
        Dim eStatus As ServiceControllerStatus = ServiceControllerStatus.Stopped
        Dim bTimeOut As Boolean = False
        '
        Try
            oService = New ServiceController(ServiceName)
        Catch Exception As Exception
            oService = Nothing
        End Try
        '
        If oService IsNot Nothing Then
            '
            Dim szService As String = String.Empty
            Dim bContinue As Boolean = True
            '
            Try
                szService = oService.ServiceName
            Catch Exception As Exception
                bContinue = False
            End Try
            '
            If bContinue Then
                If oService.Status <> ServiceControllerStatus.Stopped Then
                    '
                    ' stop service
                    '
                    Try
                        oService.Stop()
                    Catch Exception As Exception
                        ' Only an exception whose message contains "cannot open" skips the wait;
                        ' any other exception from Stop still leads into the polling loop.
                        If (Exception.Message.ToLower.IndexOf("cannot open") > -1) Then
                            bContinue = False
                        End If
                    End Try
                    '
                    If bContinue Then
                        ' Polls with Refresh because Status is cached by the controller and would
                        ' not change otherwise.
                        nCounter = 0
                        Do Until (oService.Status = ServiceControllerStatus.Stopped)
                            Threading.Thread.Sleep(1000)
                            nCounter += 1
                            ' Example: the counter reaches 121 after the 121st one-second sleep,
                            ' which ends the wait with bTimeOut set.
                            If (nCounter > 120) Then
                                bTimeOut = True
                                Exit Do
                            Else
                                oService.Refresh()
                            End If
                        Loop
                        '
                    End If
                End If
                '
                If oService.Status <> ServiceControllerStatus.Running Then
                    '
                    ' start service
                    '
                    Try
                        ' Start is attempted even when the stop step ended in a "cannot open"
                        ' error or a timeout; in that case bContinue is already False and the
                        ' start wait below is skipped.
                        oService.Start()
                    Catch Exception As Exception
                        If (Exception.Message.ToLower.IndexOf("cannot open") > -1) Then
                            bContinue = False
                        End If
                    End Try
                    '
                    If bContinue Then
                        nCounter = 0
                        Do Until (oService.Status = ServiceControllerStatus.Running)
                            Threading.Thread.Sleep(1000)
                            nCounter += 1
                            If (nCounter > 120) Then
                                bTimeOut = True
                                Exit Do
                            Else
                                oService.Refresh()
                            End If
                        Loop
                        '
                    End If
                End If
            Else
                ' A failed probe counts as failure for the result.
                bTimeOut = True
            End If
            oService.Dispose()
            oService = Nothing
            '
        End If
        '
        Return Not (bTimeOut)
    End Function

    ''' <summary>
    ''' Used only by UninstallService, and works like the stop half of Restart: it acts on any state
    ''' other than Stopped and waits for Stopped to appear.
    ''' </summary>
    Private Function StopService() As Boolean
        Dim nCounter As Integer = 0
        Dim oService As ServiceController = Nothing
        Dim eStatus As ServiceControllerStatus = ServiceControllerStatus.Stopped
        Dim bTimeOut As Boolean = False
        '
        Try
            oService = New ServiceController(ServiceName)
        Catch Exception As Exception
            oService = Nothing
        End Try
        '
        If oService IsNot Nothing Then
            '
            Dim szService As String = String.Empty
            Dim bContinue As Boolean = True
            '
            Try
                szService = oService.ServiceName
            Catch Exception As Exception
                bContinue = False
            End Try
            '
            If bContinue Then
                If oService.Status <> ServiceControllerStatus.Stopped Then
                    '
                    ' stop service
                    '
                    Try
                        oService.Stop()
                    Catch Exception As Exception
                        If (Exception.Message.ToLower.IndexOf("cannot open") > -1) Then
                            bContinue = False
                        End If
                    End Try
                    '
                    nCounter = 0
                    ' A "cannot open" error skips the wait and returns True, since bTimeOut stays
                    ' False.
                    If bContinue Then
                        Do Until (oService.Status = ServiceControllerStatus.Stopped)
                            Threading.Thread.Sleep(1000)
                            nCounter += 1
                            If (nCounter > 120) Then
                                bTimeOut = True
                                Exit Do
                            Else
                                oService.Refresh()
                            End If
                        Loop
                        '
                    End If
                End If
            Else
                ' When the service cannot be found, the result is False, and UninstallService then
                ' deletes nothing.
                bTimeOut = True
            End If
            oService.Dispose()
            oService = Nothing
            '
        End If
        '
        Return Not (bTimeOut)
    End Function

    ''' <summary>
    ''' Turns a status into display text; Stopped is shown as "Waiting For Service To Start", and a
    ''' value outside the seven known ones is shown with its number.
    ''' </summary>
    Public Function StateString(ByVal eState As ServiceControllerStatus) As String
        Dim szResult As String = String.Empty
        '
        Select Case eState
            Case ServiceControllerStatus.ContinuePending
                szResult = "ContinuePending"
            Case ServiceControllerStatus.Paused
                szResult = "Paused"
            Case ServiceControllerStatus.PausePending
                szResult = "PausePending"
            Case ServiceControllerStatus.Running
                szResult = "Running"
            Case ServiceControllerStatus.StartPending
                szResult = "Service Starting"
            Case ServiceControllerStatus.Stopped
                szResult = "Waiting For Service To Start" 'Service Stopped
            Case ServiceControllerStatus.StopPending
                szResult = "StopPending"
            Case Else
                szResult = "Unknown Service Status " & CInt(eState)
        End Select
        '
        Return (szResult)
    End Function

    ''' <summary>
    ''' Maps the status to SQL-labelled text and raises ServiceStateChanged; Visual Basic events run
    ''' their handlers on the calling thread before this returns, so slow handlers slow the polling
    ''' in WaitForStart.
    ''' </summary>
    Private Sub DisplayServiceState(ByVal eState As ServiceControllerStatus)
        Dim szState As String = String.Empty
        '
        Select Case eState
            Case ServiceControllerStatus.ContinuePending
                szState = "SQL ContinuePending"
            Case ServiceControllerStatus.Paused
                szState = "SQL Paused"
            Case ServiceControllerStatus.PausePending
                szState = "SQL PausePending"
            Case ServiceControllerStatus.Running
                szState = "SQL Is Running"
            Case ServiceControllerStatus.StartPending
                szState = "SQL Service Starting"
            Case ServiceControllerStatus.Stopped
                szState = "Waiting For SQL Service To Start" 'Service Stopped
            Case ServiceControllerStatus.StopPending
                szState = "SQL StopPending"
            Case Else
                szState = "Unknown SQL Service Status"
        End Select
        '
        RaiseEvent ServiceStateChanged(Me, szState)
    End Sub

    ''' <summary>
    ''' Reports the current state and, if the service is Stopped, starts it; then it waits up to
    ''' about one minute of wall-clock time for Running. For a state such as StartPending or Paused
    ''' no start is requested and the method only waits.
    ''' </summary>
    Public Function WaitForStart() As Boolean
        Dim bError As Boolean = False
        Dim oService As ServiceController = Nothing
        '
        Try
            oService = New ServiceController(ServiceName)
        Catch Exception As Exception
            oService = Nothing
        End Try
        '
        If oService IsNot Nothing Then
            '
            Dim szService As String = String.Empty
            Dim bContinue As Boolean = True
            '
            Try
                szService = oService.ServiceName
            Catch Exception As Exception
                bContinue = False
            End Try
            '
            Dim szErrorText As String = String.Empty
            If bContinue Then
                ' The first event carries the state before anything is done; later events come
                ' only from polls that are not yet Running.
                DisplayServiceState(oService.Status)
                If oService.Status <> ServiceControllerStatus.Running Then
                    Dim szError As String = String.Empty
                    If oService.Status = ServiceControllerStatus.Stopped Then
                        Try
                            oService.Start()
                            oService.Refresh()
                        Catch Exception As Exception
                            szError = Exception.Message
                        End Try
                    End If
                    ' szError is empty when Start succeeded or was not tried, so the match fails
                    ' and the wait runs; only a message containing this exact case-sensitive text,
                    ' with the service name in it, skips the wait and returns False.
                    If szError.IndexOf("Cannot open " + ServiceName + " service on computer") > -1 Then
                        bError = True
                    Else
                        ' The deadline is checked only after a poll that is not Running, and one
                        ' second is slept between polls, so the wait can run about a second past
                        ' the minute.
                        Dim dtStop As DateTime = DateTime.Now.AddMinutes(1)
                        Do Until oService.Status = ServiceControllerStatus.Running
                            oService.Refresh()
                            If oService.Status <> ServiceControllerStatus.Running Then
                                DisplayServiceState(oService.Status)
                                If DateTime.Now > dtStop Then
                                    bError = True
                                    Exit Do
                                Else
                                    Threading.Thread.Sleep(1000)
                                End If
                            End If
                        Loop
                    End If
                End If
            Else
                ' When the service cannot be found, this returns False; when the controller cannot
                ' be built, it returns True.
                bError = True
            End If
            oService.Dispose()
            oService = Nothing
            '
        End If
        '
        Return Not (bError)
        '
    End Function

    ''' <summary>
    ''' Checks for the service by probing its name on a controller instead of listing every service
    ''' as ServiceInstalled does; it is True only when reading ServiceName succeeds.
    ''' </summary>
    Public Function ServiceExists() As Boolean
        Dim oService As ServiceController = Nothing
        Dim bReturn As Boolean = False
        '
        Try
            oService = New ServiceController(ServiceName)
        Catch Exception As Exception
            oService = Nothing
        End Try
        '
        If oService IsNot Nothing Then
            '
            Dim szService As String = String.Empty
            '
            Try
                szService = oService.ServiceName
                bReturn = True
            Catch Exception As Exception
                '
            End Try
            oService.Dispose()
            oService = Nothing
        End If
        Return bReturn
    End Function

    ''' <summary>
    ''' Requests a start unless the service is already Running, and returns True in that case
    ''' without further action. When bWaitForStart is False it returns right after the request, so
    ''' the service may still be StartPending.
    ''' </summary>
    Public Function StartService(ByVal bWaitForStart As Boolean) As Boolean
        Dim nCounter As Integer = 0
        Dim oService As ServiceController = Nothing
        Dim eStatus As ServiceControllerStatus = ServiceControllerStatus.Stopped
        Dim bTimeOut As Boolean = False
        '
        Try
            oService = New ServiceController(ServiceName)
        Catch Exception As Exception
            oService = Nothing
        End Try
        '
        If oService IsNot Nothing Then
            '
            Dim szService As String = String.Empty
            Dim bContinue As Boolean = True
            '
            Try
                szService = oService.ServiceName
            Catch Exception As Exception
                bContinue = False
            End Try
            '
            If bContinue Then
                If oService.Status <> ServiceControllerStatus.Running Then
                    Dim bError As Boolean = False
                    Try
                        ' Any exception from Start is caught here; the state is then read again
                        ' through ServiceState, so a service that is already Running, for example
                        ' one started elsewhere, still counts as success.
                        oService.Start()
                    Catch
                        bError = True
                    End Try
                    If bError = False Then
                        If bWaitForStart Then
                            nCounter = 0
                            ' Same 121-round, one-second limit as Restart.
                            Do Until (oService.Status = ServiceControllerStatus.Running)
                                Threading.Thread.Sleep(1000)
                                nCounter += 1
                                If (nCounter > 120) Then
                                    bTimeOut = True
                                    Exit Do
                                Else
                                    oService.Refresh()
                                End If
                            Loop
                        End If
                    Else
                        eStatus = ServiceState()
                        If eStatus <> ServiceControllerStatus.Running Then
                            bTimeOut = True
                        End If
                    End If
                End If
            Else
                bTimeOut = True
            End If
            oService.Dispose()
            oService = Nothing
            '
        End If
        '
        Return Not (bTimeOut)
    End Function

    ''' <summary>
    ''' Requests a stop only when the service is Running; any other state, including Paused or
    ''' StartPending, returns True without a stop request.
    ''' </summary>
    Public Function StopService(ByVal bWaitForStop As Boolean) As Boolean
        Dim nCounter As Integer = 0
        Dim oService As ServiceController = Nothing
        Dim eStatus As ServiceControllerStatus = ServiceControllerStatus.Stopped
        Dim bTimeOut As Boolean = False
        '
        Try
            oService = New ServiceController(ServiceName)
        Catch Exception As Exception
            oService = Nothing
        End Try
        '
        If oService IsNot Nothing Then
            '
            Dim szService As String = String.Empty
            Dim bContinue As Boolean = True
            '
            Try
                szService = oService.ServiceName
            Catch Exception As Exception
                bContinue = False
            End Try
            '
            If bContinue Then
                If oService.Status = ServiceControllerStatus.Running Then
                    Dim bError As Boolean = False
                    Try
                        oService.Stop()
                    Catch
                        bError = True
                    End Try
                    If bError = False Then
                        If bWaitForStop Then
                            nCounter = 0
                            ' The loop ends as soon as the state is anything other than Running,
                            ' so StopPending already counts as stopped and the method can return
                            ' before the service has fully stopped.
                            Do While (oService.Status = ServiceControllerStatus.Running)
                                Threading.Thread.Sleep(1000)
                                nCounter += 1
                                If (nCounter > 120) Then
                                    bTimeOut = True
                                    Exit Do
                                Else
                                    oService.Refresh()
                                End If
                            Loop
                        End If
                    Else
                        ' After a failed Stop request, only a service that is still Running makes
                        ' the result False.
                        eStatus = ServiceState()
                        If eStatus = ServiceControllerStatus.Running Then
                            bTimeOut = True
                        End If
                    End If
                End If
            Else
                bTimeOut = True
            End If
            oService.Dispose()
            oService = Nothing
            '
        End If
        '
        Return Not (bTimeOut)
    End Function

    ''' <summary>
    ''' Sets all four fields from the arguments, replacing their initial values; nothing is checked
    ''' here, so an empty or Nothing name only shows up when a method uses it.
    ''' </summary>
    Public Sub New(ByVal szServiceName As String, ByVal szDisplayName As String, ByVal szEXELocation As String, ByVal szDependancy As String)
        '
        m_szServiceName = szServiceName
        m_szDisplayName = szDisplayName
        m_szEXELocation = szEXELocation
        m_szDependancy = szDependancy
        '
    End Sub
End Class
