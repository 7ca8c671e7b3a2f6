' Declares direct calls into the Windows PC/SC smart-card library, winscard.dll. A caller
' establishes a context, lists the readers, and connects to a reader to get a card handle. That
' handle is used to send APDUs, issue driver control codes, or read the card state, ATR and
' attributes. The caller then disconnects the card and releases the context. Each function returns
' a PC/SC status code, where 0 means success.
Imports System.Runtime.InteropServices

Namespace SimpleApduSender
    Public Class WinSCard
        ''' <summary>
        ''' phContext receives the context handle that SCardConnect, SCardListReaders and
        ''' SCardGetStatusChange take. The two reserved pointers are passed as IntPtr.Zero.
        ''' </summary>
        <DllImport("winscard.dll")>
        Public Shared Function SCardEstablishContext(
            ByVal dwScope As UInteger,
            ByVal notUsed1 As IntPtr,
            ByVal notUsed2 As IntPtr,
            <Out()> ByRef phContext As IntPtr) As Integer
        End Function

        <DllImport("winscard.dll")>
        Public Shared Function SCardReleaseContext(ByVal phContext As IntPtr) As Integer
        End Function

        ''' <summary>
        ''' With no CharSet set, cReaderName is marshaled as ANSI, the same encoding
        ''' SCardListReadersA returns. ActiveProtocol receives the negotiated protocol, which
        ''' decides which SCARD_IO_REQUEST to pass to SCardTransmit.
        ''' </summary>
        <DllImport("winscard.dll")>
        Public Shared Function SCardConnect(
            ByVal hContext As IntPtr,
            ByVal cReaderName As String,
            ByVal dwShareMode As UInteger,
            ByVal dwPrefProtocol As UInteger,
            <Out()> ByRef hCard As IntPtr,
            <Out()> ByRef ActiveProtocol As IntPtr) As Integer
        End Function

        ''' <summary>
        ''' Disposition tells the service what to do with the card on disconnect: leave it, reset
        ''' it, unpower it or eject it.
        ''' </summary>
        <DllImport("winscard.dll")>
        Public Shared Function SCardDisconnect(
            ByVal hCard As IntPtr,
            ByVal Disposition As Integer) As Integer
        End Function

        ''' <summary>
        ''' mszReaders receives reader names separated by null bytes and ended by a double null. A
        ''' call with Nothing for the buffer returns the needed size in pcchReaders, so the buffer
        ''' can be allocated before a second call.
        ''' </summary>
        <DllImport("winscard.dll", EntryPoint:="SCardListReadersA", CharSet:=CharSet.Ansi)>
        Public Shared Function SCardListReaders(
            ByVal hContext As IntPtr,
            ByVal mszGroups As Byte(),
            ByVal mszReaders As Byte(),
            ByRef pcchReaders As UInteger) As Integer
        End Function

        <DllImport("winscard.dll")>
        Public Shared Function SCardState(
            ByVal hCard As IntPtr,
            ByRef state As IntPtr,
            ByRef protocol As IntPtr,
            ByVal ATR As Byte(),
            ByRef ATRLen As Integer) As Integer
        End Function


        ''' <summary>
        ''' RecvBuffLen goes in as the capacity of RecvBuff and comes back as the number of bytes
        ''' received. An APDU response ends with the two status bytes SW1 and SW2.
        ''' </summary>
        <DllImport("winscard.dll")>
        Public Shared Function SCardTransmit(
            ByVal hCard As IntPtr,
            ByRef pioSendRequest As SCARD_IO_REQUEST,
            ByVal SendBuff As Byte(),
            ByVal SendBuffLen As Integer,
            ByRef pioRecvRequest As SCARD_IO_REQUEST,
            ByVal RecvBuff As Byte(),
            ByRef RecvBuffLen As Integer) As Integer
        End Function

        ' control driver directly
        <DllImport("winscard.dll")>
        Public Shared Function SCardControl(
            ByVal hCard As IntPtr,
            ByVal controlCode As Integer,
            ByVal sendBuffer As Byte(),
            ByVal sendSize As Integer,
            ByVal recvBuffer As Byte(),
            ByVal recvSize As Integer,
            ByRef returnedSize As Integer) As Integer
        End Function

        ''' <summary>
        ''' Because only one structure is passed by reference, this call watches a single reader.
        ''' value_Timeout is in milliseconds.
        ''' </summary>
        <DllImport("winscard.dll", CharSet:=CharSet.Unicode)>
        Public Shared Function SCardGetStatusChange(
            ByVal hContext As IntPtr,
            ByVal value_Timeout As Integer,
            ByRef ReaderState As SCARD_READERSTATE,
            ByVal ReaderCount As UInteger) As Integer
        End Function

        ''' <summary>
        ''' pcbAttrLen carries the buffer size in and the attribute length out. SetLastError lets
        ''' the caller read the Win32 error through Marshal.GetLastWin32Error.
        ''' </summary>
        <DllImport("winscard.dll", SetLastError:=True, CharSet:=CharSet.Unicode, EntryPoint:="SCardGetAttrib")>
        Public Shared Function SCardGetAttrib(
            ByVal hCard As IntPtr,
            ByVal dwAttrId As UInteger,
            ByVal pbAttr As Byte(),
            ByRef pcbAttrLen As IntPtr) As Integer
        End Function
    End Class
End Namespace
