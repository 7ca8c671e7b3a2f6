' Finds another desktop application's top-level window by its title and sends it a text command
' through WM_COPYDATA, or checks whether that application is running. GetWindowClassName maps an
' eApplication value to a window title and a lowercase name fragment: the title drives FindWindow,
' and the fragment is matched against process names. Outgoing text becomes ASCII bytes, which are
' copied to unmanaged memory, wrapped in a COPYDATASTRUCT and handed to NativeMethods.cSendMsg,
' whose Start result is returned to the caller.
Imports System.Text

Public Class cSendMessage
    Public Enum eApplication
        EposApp = 1
        ServerAPP = 2
        EposConfig = 3
        PosLinkKVAPP = 4
        ClockOnOffApp = 5
        KVAppocation = 6
        KVServerApplication = 7
        EFTConnect = 8
        KVConnect = 9

    End Enum
    ''' <summary>
    ''' Windows message number for WM_COPYDATA, which lets the receiving process read the block that
    ''' the COPYDATASTRUCT points to.
    ''' </summary>
    Public Const WM_COPYDATA As Integer = &H4A
    ''' <summary>
    ''' bCommOK only records that the target window was found and the message was handed over;
    ''' iResult carries the value returned by cSendMsg.Start and stays 0 when no window was found.
    ''' </summary>
    Public Structure SENDMESSAGE_RESULT
        Public bCommOK As Boolean
        Public iResult As Integer
    End Structure
    ''' <summary>
    ''' Sends the literal command REFRESHCONFIG and reports only whether the window was found,
    ''' discarding the receiver's reply value.
    ''' </summary>
    Public Function RefreshConfig(ByVal eApp As eApplication) As Boolean
        Return SendMessage(eApp, "REFRESHCONFIG").bCommOK
    End Function
    Public Function SendMessageToWindow(ByVal szClassName As String, ByVal szWindow As String, ByVal szMessage As String) As SENDMESSAGE_RESULT
        Dim SendMessageResult As New SENDMESSAGE_RESULT
        Dim hWnd As IntPtr
        SendMessageResult.bCommOK = False
        SendMessageResult.iResult = 0


        ' Unlike SendMessage, the window here must match both the class name and the title passed
        ' in.
        hWnd = NativeMethods.FindWindow(szClassName, szWindow)
        If hWnd.ToInt64 > 0 Then
            SendMessageResult.bCommOK = True
            Dim byteArray As Byte() = ConvertStringToByteArray(szMessage)
            Dim unmangedPointer As IntPtr = Runtime.InteropServices.Marshal.AllocCoTaskMem(byteArray.Length)
            Runtime.InteropServices.Marshal.Copy(byteArray, 0, unmangedPointer, byteArray.Length)

            Dim cds As New NativeMethods.COPYDATASTRUCT
            cds = New NativeMethods.COPYDATASTRUCT()
            ' cbData is the exact byte count with no terminating zero, so the receiver must use
            ' the length rather than scan for a null.
            cds.cbData = byteArray.Length
            cds.dwData = IntPtr.Zero
            cds.lpData = unmangedPointer

            Dim ds As New NativeMethods.cSendMsg(hWnd, WM_COPYDATA, 0, cds)
            SendMessageResult.iResult = ds.Start(20)
            ' The block must stay allocated until Start returns, because it is read while
            ' WM_COPYDATA is delivered; it is released immediately after.
            Runtime.InteropServices.Marshal.FreeCoTaskMem(unmangedPointer)
        Else
            SendMessageResult.bCommOK = False ' "Could not find window"
            SendMessageResult.iResult = 0
        End If
       
        Return SendMessageResult
    End Function
    Public Function SendMessage(ByVal Application As eApplication, ByVal szMessage As String) As SENDMESSAGE_RESULT
        Dim SendMessageResult As New SENDMESSAGE_RESULT
        Dim szWindow As String = String.Empty
        Dim szClassName As String = String.Empty
        Dim hWnd As IntPtr

        ' Applications not listed in GetWindowClassName, such as EposConfig or EFTConnect, leave
        ' both strings empty, so FindWindow is skipped, hWnd stays zero and the result has bCommOK
        ' False.
        GetWindowClassName(Application, szWindow, szClassName)

        ' Only the title is searched; passing Nothing as the class name lets a window of any class
        ' match.
        If szWindow.Length > 0 Then hWnd = NativeMethods.FindWindow(Nothing, szWindow)
        SendMessageResult.bCommOK = False
        SendMessageResult.iResult = 0
        If hWnd.ToInt64 > 0 Then
            SendMessageResult.bCommOK = True
            Dim byteArray As Byte() = ConvertStringToByteArray(szMessage)
            Dim unmangedPointer As IntPtr = Runtime.InteropServices.Marshal.AllocCoTaskMem(byteArray.Length)
            Runtime.InteropServices.Marshal.Copy(byteArray, 0, unmangedPointer, byteArray.Length)

            Dim cds As New NativeMethods.COPYDATASTRUCT
            cds = New NativeMethods.COPYDATASTRUCT()
            cds.cbData = byteArray.Length
            cds.dwData = IntPtr.Zero
            cds.lpData = unmangedPointer

            Dim ds As New NativeMethods.cSendMsg(hWnd, WM_COPYDATA, 0, cds)
            SendMessageResult.iResult = ds.Start(20)
            Runtime.InteropServices.Marshal.FreeCoTaskMem(unmangedPointer)
        Else
            SendMessageResult.bCommOK = False ' "Could not find window"
            SendMessageResult.iResult = 0
        End If
        Return SendMessageResult
    End Function


    ''' <summary>
    ''' Maps four of the nine eApplication values; for the rest the ByRef strings keep whatever the
    ''' caller passed, which every caller here initializes to empty.
    ''' </summary>
    Private Sub GetWindowClassName(ByVal Application As eApplication, ByRef szWindow As String, ByRef szClassName As String)
        Select Case Application
            Case eApplication.EposApp
                szWindow = "Epos Application"
                szClassName = "poslink"
            Case eApplication.ServerAPP
                szWindow = "Epos Server"
                szClassName = "eposserver"
            Case eApplication.PosLinkKVAPP
                szWindow = "KVMonitor"
                szClassName = "poslinkkv"
            Case eApplication.ClockOnOffApp
                szWindow = "Time And Attendance"
                szClassName = "clockonclockoff"
        End Select
    End Sub
    Public Function ProcessRunning(ByVal Application As eApplication) As Boolean
        Dim p As Process
        Dim szProcess As String
        Dim szWindow As String = String.Empty
        Dim szClassName As String = String.Empty
        Dim iOpenProc As Integer = 0
        GetWindowClassName(Application, szWindow, szClassName)

        ' The match is a case-insensitive substring test, so EposApp's fragment "poslink" also
        ' counts a process named PosLinkKV; any single match makes the result True.
        If szClassName.Length > 0 Then


            For Each p In Process.GetProcesses
                Try
                    ' ProcessName can throw for a process that has exited or cannot be queried, so
                    ' such entries are treated as nameless and skipped.
                    szProcess = p.ProcessName
                Catch ex As Exception
                    szProcess = String.Empty
                End Try
                If szProcess IsNot Nothing AndAlso szProcess.Length > 0 Then
                    If szProcess.ToLower.Contains(szClassName.ToLower) Then
                        iOpenProc += 1
                    End If
                End If
                ' Each Process object returned by GetProcesses is disposed after inspection to
                ' release its resources.
                p.Dispose()
            Next
        End If
        ' When nothing matched, the function value stays at its default, False.
        If iOpenProc > 0 Then
            ProcessRunning = True
        End If
    End Function
    ''' <summary>
    ''' Checks the title first, and only when no window is found does it count processes whose name
    ''' contains the fragment. It returns True once the count reaches iInstanceCount: with two
    ''' matching processes, 2 gives True and 3 gives False, and 0 or less gives True even with none
    ''' running.
    ''' </summary>
    Public Function WindowOpen(ByVal Application As eApplication, ByVal iInstanceCount As Integer) As Boolean
        Dim szWindow As String = ""
        Dim szClassName As String = String.Empty
        Dim hWnd As IntPtr

        WindowOpen = False

        Dim p As Process
        Dim szProcess As String


        Dim iOpenProc As Integer = 0

        GetWindowClassName(Application, szWindow, szClassName)

        If szWindow.Length > 0 Then hWnd = NativeMethods.FindWindow(Nothing, szWindow)
        If hWnd.ToInt64 > 0 Then
            WindowOpen = True
        End If


        If hWnd.ToInt32 = 0 Then
            ' Window not found by window name, check processes by process name
            For Each p In Process.GetProcesses
                Try
                    szProcess = p.ProcessName
                Catch ex As Exception
                    szProcess = String.Empty
                End Try
                If szProcess IsNot Nothing AndAlso szProcess.Length > 0 AndAlso szClassName.Length > 0 Then
                    If szProcess.ToLower.Contains(szClassName.ToLower) Then
                        iOpenProc += 1
                    End If
                End If
                p.Dispose()
            Next

            If iOpenProc >= iInstanceCount Then
                WindowOpen = True
            End If
        End If
        Return WindowOpen
    End Function
    ''' <summary>
    ''' Title-only check with no process fallback, so an application running without a window of
    ''' exactly that title reports False.
    ''' </summary>
    Public Function WindowOpen(ByVal Application As eApplication) As Boolean
        Dim szWindow As String = String.Empty
        Dim szClassName As String = String.Empty

        WindowOpen = False

        GetWindowClassName(Application, szWindow, szClassName)
        Dim hWnd As IntPtr
        If szWindow.Length > 0 Then hWnd = NativeMethods.FindWindow(Nothing, szWindow)
        If hWnd.ToInt64 > 0 Then
            WindowOpen = True
        End If

        Return WindowOpen
    End Function
    Private Function ConvertStringToByteArray(ByVal stringToConvert As String) As Byte()

        ' ASCIIEncoding replaces any character above 127 with a question mark, so non-ASCII text
        ' does not reach the receiver intact.
        Return (New ASCIIEncoding).GetBytes(stringToConvert)

    End Function

End Class
