Imports System.Runtime.InteropServices

''' <summary>
''' A one-wire (Dallas key) adapter on the driver's default port. The driver DLL is loaded at
''' OpenPort and its calls are bound through the TM* delegates (Menadzer.vb). Each read opens a
''' short session, walks the bus and reports the first key that is not the adapter's own id chip.
''' </summary>
Public Class cTimex

    Public Class cOpenPortResult
        Public m_bError As Boolean
        Public m_szError As String = String.Empty
        Public m_iPortNum As Integer
        Public m_iPortType As Integer
        ''' <summary>
        ''' Rom id of the first device on the bus at open: the adapter's id chip.
        ''' </summary>
        Public m_szSerialNo As String = String.Empty
    End Class

    Public Class cReadPortResult
        Public m_bError As Boolean
        Public m_szError As String = String.Empty
        ''' <summary>
        ''' Rom id of the key on the reader, empty when none.
        ''' </summary>
        Public m_szReturn As String = String.Empty
        Public m_bDallasKeyOff As Boolean
    End Class

    Private Const STATE_BUFFER_SIZE As Integer = 15360

    Private m_hDll As IntPtr = IntPtr.Zero
    Private m_iPortNum As Short
    Private m_iPortType As Short
    Private m_szAdapterRom As String = String.Empty

    Private m_fnReadDefaultPort As TMReadDefaultPort
    Private m_fnStartSession As TMExtendedStartSession
    Private m_fnSetup As TMSetup
    Private m_fnFirst As TMFirst
    Private m_fnNext As TMNext
    Private m_fnRom As TMRom
    Private m_fnEndSession As TMEndSession

    Private Function Bind(Of T As Class)(ByVal szName As String) As T
        Dim pProc As IntPtr = NativeMethods.GetProcAddress(m_hDll, szName)
        If pProc = IntPtr.Zero Then
            Throw New EntryPointNotFoundException(szName)
        End If
        Return DirectCast(CObj(Marshal.GetDelegateForFunctionPointer(pProc, GetType(T))), T)
    End Function

    ''' <summary>
    ''' Loads the driver, reads its default port and checks the adapter answers.
    ''' </summary>
    Public Function OpenPort() As cOpenPortResult
        Dim objResult As New cOpenPortResult

        Try
            If m_hDll = IntPtr.Zero Then
                If IntPtr.Size = 8 Then
                    m_hDll = NativeMethods.LoadLibrary("IBFS64.dll")
                Else
                    m_hDll = NativeMethods.LoadLibrary("IBFS32.dll")
                End If
                If m_hDll = IntPtr.Zero Then
                    objResult.m_bError = True
                    objResult.m_szError = "One-Wire Driver Not Found"
                    Return objResult
                End If
                m_fnReadDefaultPort = Bind(Of TMReadDefaultPort)("TMReadDefaultPort")
                m_fnStartSession = Bind(Of TMExtendedStartSession)("TMExtendedStartSession")
                m_fnSetup = Bind(Of TMSetup)("TMSetup")
                m_fnFirst = Bind(Of TMFirst)("TMFirst")
                m_fnNext = Bind(Of TMNext)("TMNext")
                m_fnRom = Bind(Of TMRom)("TMRom")
                m_fnEndSession = Bind(Of TMEndSession)("TMEndSession")
            End If

            If m_fnReadDefaultPort(m_iPortType, m_iPortNum) < 1 Then
                objResult.m_bError = True
                objResult.m_szError = "No Default One-Wire Port"
            Else
                objResult.m_iPortNum = m_iPortNum
                objResult.m_iPortType = m_iPortType
                Dim arrRoms As List(Of String) = Nothing
                objResult.m_szError = ReadBus(arrRoms)
                If objResult.m_szError.Length > 0 Then
                    objResult.m_bError = True
                ElseIf arrRoms.Count > 0 Then
                    m_szAdapterRom = arrRoms(0)
                    objResult.m_szSerialNo = m_szAdapterRom
                End If
            End If
        Catch ex As Exception
            objResult.m_bError = True
            objResult.m_szError = ex.Message
        End Try

        If objResult.m_bError Then
            ClosePort()
        End If
        Return objResult
    End Function

    ''' <summary>
    ''' One pass over the bus: the first rom that is not the adapter's is the key; none is key off.
    ''' </summary>
    Public Function ReadPort() As cReadPortResult
        Dim objResult As New cReadPortResult

        If m_hDll = IntPtr.Zero Then
            objResult.m_bError = True
            objResult.m_szError = "Port Not Open"
            Return objResult
        End If
        Try
            Dim arrRoms As List(Of String) = Nothing
            objResult.m_szError = ReadBus(arrRoms)
            If objResult.m_szError.Length > 0 Then
                objResult.m_bError = True
            Else
                For Each szRom As String In arrRoms
                    If szRom <> m_szAdapterRom Then
                        objResult.m_szReturn = szRom
                        Exit For
                    End If
                Next
                objResult.m_bDallasKeyOff = objResult.m_szReturn.Length = 0
            End If
        Catch ex As Exception
            objResult.m_bError = True
            objResult.m_szError = ex.Message
        End Try
        Return objResult
    End Function

    ''' <summary>
    ''' Lists the rom ids on the bus as hex strings. Returns the error text, empty on success.
    ''' </summary>
    Private Function ReadBus(ByRef arrRoms As List(Of String)) As String
        Dim iOptions As Integer = 0
        Dim arrState(STATE_BUFFER_SIZE - 1) As Byte
        Dim iSession As Integer

        arrRoms = New List(Of String)
        iSession = m_fnStartSession(m_iPortNum, m_iPortType, iOptions)
        If iSession <= 0 Then
            Return "One-Wire Port Busy Or Not Found (" & CStr(iSession) & ")"
        End If
        Try
            If m_fnSetup(iSession) <> 1 Then
                Return "One-Wire Adapter Setup Failed"
            End If
            Dim iFound As Short = m_fnFirst(iSession, arrState)
            While iFound > 0
                Dim arrRom(7) As Short
                m_fnRom(iSession, arrState, arrRom)
                Dim szRom As String = String.Empty
                For Each iByte As Short In arrRom
                    szRom &= Conversion.Hex(iByte And &HFF).PadLeft(2, "0"c)
                Next
                arrRoms.Add(szRom)
                iFound = m_fnNext(iSession, arrState)
            End While
            If iFound < 0 Then
                Return "One-Wire Search Error (" & CStr(iFound) & ")"
            End If
        Finally
            m_fnEndSession(iSession)
        End Try
        Return String.Empty
    End Function

    Public Sub ClosePort()
        If m_hDll <> IntPtr.Zero Then
            Try
                NativeMethods.FreeLibrary(m_hDll)
            Catch ex As Exception
            End Try
            m_hDll = IntPtr.Zero
        End If
        m_szAdapterRom = String.Empty
    End Sub

End Class
