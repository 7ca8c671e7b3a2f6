' Declares the managed values and layouts used for smart-card calls: protocol selectors, share
' modes, release dispositions, scopes, result codes and reader-state bits, plus two structures.
' None of these types has behavior; they only fix the numbers and memory layout that callers pass
' through marshalling. CARD_STATE members are separate bits, but SCARD_READERSTATE stores its
' states as plain UInteger fields, so the two meet only through explicit conversion.
Imports System.Runtime.InteropServices
Namespace SimpleApduSender
  ''' <summary>
  ''' T0, T1, T15 and Raw each take a separate bit, so Any is the bitwise union of T0 and T1 only: 1
  ''' Or 2 = 3. T15 (8) and Raw (&amp;H10000 = 65536) are not part of Any.
  ''' </summary>
  Public Enum SCardProtocol
    Unset = 0
    T0 = 1
    T1 = 2
    Raw = &H10000
    T15 = 8
    [Any] = (T1 Or T0)
  End Enum

  ''' <summary>
  ''' Share modes are the plain values 1 to 3, not bits, so one mode is chosen at a time and they
  ''' are not combined.
  ''' </summary>
  Public Enum SCardShareModes
    Exclusive = 1
    [Shared] = 2
    Direct = 3
  End Enum

  ''' <summary>Specifies what should be done with the card when the reference to it is released.</summary>
  Public Enum SCardReaderDisposition
    ''' <summary>Don't do anything special.</summary>
    Leave = 0
    ''' <summary>Reset the card (warm reset)</summary>
    Reset = 1
    ''' <summary>Reset the card (cold reset)</summary>
    Unpower = 2
    ''' <summary>Eject the card.</summary>
    Eject = 3
  End Enum
  ''' <summary>Specifies the smart card scope.</summary>
  Public Enum SCardScopes
    ''' <summary>User Scope.</summary>
    User = 0
    ''' <summary>Terminal Scope.</summary>
    [Terminal] = 1
    ''' <summary>System Scope.</summary>
    [System] = 2
    ''' <summary>Globally.</summary>
    [Global] = 3
  End Enum

  ''' <summary>Smart card return codes.</summary>
  Public Enum SCardReturnValues
    ''' <summary>
    ''' ERROR_BROKEN_PIPE is written in decimal (109) and ERROR_BAD_COMMAND in hex (&amp;H16 = 22).
    ''' The SCARD_ codes are 32-bit hex literals with the high bit set, which VB types as Integer,
    ''' so those members hold negative values and match a result read as Integer bit for bit.
    ''' </summary>
    ERROR_BROKEN_PIPE                        = 109
    ERROR_BAD_COMMAND                        = &H16
    SCARD_E_BAD_SEEK                         = &H80100029
    SCARD_E_CANCELLED                        = &H80100002
    SCARD_E_CANT_DISPOSE                     = &H8010000E
    SCARD_E_CARD_UNSUPPORTED                 = &H8010001C
    SCARD_E_CERTIFICATE_UNAVAILABLE          = &H8010002D
    SCARD_E_COMM_DATA_LOST                   = &H8010002F
    SCARD_E_DIR_NOT_FOUND                    = &H80100023
    SCARD_E_DUPLICATE_READER                 = &H8010001B
    SCARD_E_FILE_NOT_FOUND                   = &H80100024
    SCARD_E_ICC_CREATEORDER                  = &H80100021
    SCARD_E_ICC_INSTALLATION                 = &H80100020
    SCARD_E_INSUFFICIENT_BUFFER              = &H80100008
    SCARD_E_INVALID_ATR                      = &H80100015
    SCARD_E_INVALID_CHV                      = &H8010002A
    SCARD_E_INVALID_HANDLE                   = &H80100003
    SCARD_E_INVALID_PARAMETER                = &H80100004
    SCARD_E_INVALID_TARGET                   = &H80100005
    SCARD_E_INVALID_VALUE                    = &H80100011
    SCARD_E_NO_ACCESS                        = &H80100027
    SCARD_E_NO_DIR                           = &H80100025
    SCARD_E_NO_FILE                          = &H80100026
    SCARD_E_NO_KEY_CONTAINER                 = &H80100030
    SCARD_E_NO_MEMORY                        = &H80100006
    SCARD_E_NO_PIN_CACHE                     = &H80100033
    SCARD_E_NO_READERS_AVAILABLE             = &H8010002E
    SCARD_E_NO_SERVICE                       = &H8010001D
    SCARD_E_NO_SMARTCARD                     = &H8010000C
    SCARD_E_NO_SUCH_CERTIFICATE              = &H8010002C
    SCARD_E_NOT_READY                        = &H80100010
    SCARD_E_NOT_TRANSACTED                   = &H80100016
    SCARD_E_PCI_TOO_SMALL                    = &H80100019
    SCARD_E_PIN_CACHE_EXPIRED                = &H80100032
    SCARD_E_PROTO_MISMATCH                   = &H8010000F
    SCARD_E_READ_ONLY_CARD                   = &H80100034
    SCARD_E_READER_UNAVAILABLE               = &H80100017
    SCARD_E_READER_UNSUPPORTED               = &H8010001A
    SCARD_E_SERVER_TOO_BUSY                  = &H80100031
    SCARD_E_SERVICE_STOPPED                  = &H8010001E
    SCARD_E_SHARING_VIOLATION                = &H8010000B
    SCARD_E_SYSTEM_CANCELLED                 = &H80100012
    SCARD_E_TIMEOUT                          = &H8010000A
    SCARD_E_UNEXPECTED                       = &H8010001F
    SCARD_E_UNKNOWN_CARD                     = &H8010000D
    SCARD_E_UNKNOWN_READER                   = &H80100009
    SCARD_E_UNKNOWN_RES_MNG                  = &H8010002B
    SCARD_E_UNSUPPORTED_FEATURE              = &H80100022
    SCARD_E_WRITE_TOO_MANY                   = &H80100028
    SCARD_F_COMM_ERROR                       = &H80100013
    SCARD_F_INTERNAL_ERROR                   = &H80100001
    SCARD_F_UNKNOWN_ERROR                    = &H80100014
    SCARD_F_WAITED_TOO_LONG                  = &H80100007
    SCARD_P_SHUTDOWN                         = &H80100018
    ''' <summary>
    ''' This is the only zero member, so an SCardReturnValues variable left at its default value
    ''' reads as success.
    ''' </summary>
    SCARD_S_SUCCESS                          = &H0000
    SCARD_W_CANCELLED_BY_USER                = &H8010006E
    SCARD_W_CACHE_ITEM_NOT_FOUND             = &H80100070
    SCARD_W_CACHE_ITEM_STALE                 = &H80100071
    SCARD_W_CACHE_ITEM_TOO_BIG               = &H80100072
    SCARD_W_CARD_NOT_AUTHENTICATED           = &H8010006F
    SCARD_W_CHV_BLOCKED                      = &H8010006C
    SCARD_W_EOF                              = &H8010006D
    SCARD_W_REMOVED_CARD                     = &H80100069
    SCARD_W_RESET_CARD                       = &H80100068
    SCARD_W_SECURITY_VIOLATION               = &H8010006A
    SCARD_W_UNPOWERED_CARD                   = &H80100067
    SCARD_W_UNRESPONSIVE_CARD                = &H80100066
    SCARD_W_UNSUPPORTED_CARD                 = &H80100065
    SCARD_W_WRONG_CHV                        = &H8010006B
  End Enum

  ''' <summary>
  ''' Each member above UNAWARE is a distinct power of two, so states combine with Or and are tested
  ''' with And: for example, PRESENT Or CHANGED = 32 + 2 = 34. UNAWARE is 0, so And cannot detect
  ''' it; only comparing the whole value to 0 can. Friend keeps this enum inside its assembly.
  ''' </summary>
  Friend Enum CARD_STATE
    UNAWARE = 0
    IGNORE = 1
    CHANGED = 2
    UNKNOWN = 4
    UNAVAILABLE = 8
    EMPTY = 16
    PRESENT = 32
    ATRMATCH = 64
    EXCLUSIVE = 128
    INUSE = 256
    MUTE = 512
    UNPOWERED = 1024
  End Enum

  ''' <summary>
  ''' Sequential layout keeps the fields in their declared order. CharSet.Auto picks the platform's
  ''' string encoding for RdrName and UserData when the structure is marshalled.
  ''' </summary>
  <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
Public Structure SCARD_READERSTATE
    Public RdrName As String
    Public UserData As String
    ''' <summary>
    ''' The two state fields are UInteger, while CARD_STATE is Integer-based, so moving a value
    ''' between them needs an explicit conversion.
    ''' </summary>
    Public RdrCurrState As UInteger
    Public RdrEventState As UInteger
    Public ATRLength As UInteger
    ''' <summary>
    ''' The ATR buffer is marshalled inline as exactly 36 single bytes, which gives the structure a
    ''' fixed native size.
    ''' </summary>
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=36, ArraySubType:=UnmanagedType.U1)> _
    Public ATRValue() As Byte
  End Structure

  ''' <summary>Protocol control information (PCI)</summary>
  Public Structure SCARD_IO_REQUEST
    ''' <summary>Protocol in use</summary>
    Public dwProtocol As Integer
    ''' <summary>Length of PCI</summary>
    Public cbPciLength As Integer
  End Structure

End Namespace
