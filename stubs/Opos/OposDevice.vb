' Stands in for the part every OPOS control object shares (open, claim, enable, release, close),
' for the OPOS devices of the stand-ins beside this file. There is no device here: each logical
' device name opened is kept in a shared table, so the caller's "hardware" side (a test) can find
' the stand-in that a program opened by name and act as the device through it.

Namespace Opos

    ''' <summary>
    ''' Open, Claim, DeviceEnabled, Release and Close with the OPOS result codes, and the table of
    ''' the devices currently open.
    ''' </summary>
    Public MustInherit Class OposDevice

        Public Const OPOS_SUCCESS As Integer = 0
        Public Const OPOS_E_CLOSED As Integer = 101
        Public Const OPOS_E_NOTCLAIMED As Integer = 103
        Public Const OPOS_E_DISABLED As Integer = 105
        Public Const OPOS_E_ILLEGAL As Integer = 106
        Public Const OPOS_E_EXISTS As Integer = 110

        Private Shared m_arrOpen As New Dictionary(Of String, OposDevice)(StringComparer.OrdinalIgnoreCase)

        Private m_szDeviceName As String = String.Empty
        Private m_bClaimed As Boolean
        Private m_bEnabled As Boolean

        ''' <summary>
        ''' The open device of this logical name, or Nothing.
        ''' </summary>
        Public Shared Function Find(ByVal szDeviceName As String) As OposDevice
            SyncLock m_arrOpen
                If m_arrOpen.ContainsKey(szDeviceName) Then Return m_arrOpen(szDeviceName)
            End SyncLock
            Return Nothing
        End Function

        Public ReadOnly Property DeviceName() As String
            Get
                Return m_szDeviceName
            End Get
        End Property

        ''' <summary>
        ''' Opens the logical device; a name another control object holds open gives OPOS_E_EXISTS.
        ''' </summary>
        Public Function Open(ByVal szDeviceName As String) As Integer
            If m_szDeviceName.Length > 0 OrElse String.IsNullOrEmpty(szDeviceName) Then Return OPOS_E_ILLEGAL
            SyncLock m_arrOpen
                If m_arrOpen.ContainsKey(szDeviceName) Then Return OPOS_E_EXISTS
                m_arrOpen.Add(szDeviceName, Me)
            End SyncLock
            m_szDeviceName = szDeviceName
            Return OPOS_SUCCESS
        End Function

        Public Function Claim(ByVal iTimeout As Integer) As Integer
            If m_szDeviceName.Length = 0 Then Return OPOS_E_CLOSED
            m_bClaimed = True
            Return OPOS_SUCCESS
        End Function

        ''' <summary>
        ''' Only a claimed device can be enabled.
        ''' </summary>
        Public Property DeviceEnabled() As Boolean
            Get
                Return m_bEnabled
            End Get
            Set(ByVal value As Boolean)
                m_bEnabled = value AndAlso m_bClaimed
            End Set
        End Property

        Public Function Release() As Integer
            If m_bClaimed = False Then Return OPOS_E_NOTCLAIMED
            m_bClaimed = False
            m_bEnabled = False
            Return OPOS_SUCCESS
        End Function

        Public Function Close() As Integer
            If m_szDeviceName.Length = 0 Then Return OPOS_E_CLOSED
            SyncLock m_arrOpen
                m_arrOpen.Remove(m_szDeviceName)
            End SyncLock
            m_szDeviceName = String.Empty
            m_bClaimed = False
            m_bEnabled = False
            Return OPOS_SUCCESS
        End Function

        ''' <summary>
        ''' OPOS_SUCCESS when the device is open, claimed and enabled, else the code saying why not.
        ''' </summary>
        Protected Function ReadyCode() As Integer
            If m_szDeviceName.Length = 0 Then Return OPOS_E_CLOSED
            If m_bClaimed = False Then Return OPOS_E_NOTCLAIMED
            If m_bEnabled = False Then Return OPOS_E_DISABLED
            Return OPOS_SUCCESS
        End Function

    End Class

End Namespace
