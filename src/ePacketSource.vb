''' <summary>
''' Where a kitchen video packet came from. A packet carries the number as it is, so a value
''' outside this list is kept unchanged.
''' </summary>
Public Enum ePacketSource
    eNone = 0
End Enum
