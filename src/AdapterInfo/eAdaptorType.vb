' Gives names to numeric adapter-type codes; codes not listed have no member, and 0 (UNKNOWN) is
' the default.
Namespace AdapterInfo
Public Enum eAdaptorType
  UNKNOWN = 0
  MIB_IF_TYPE_OTHER = 1
  MIB_IF_TYPE_ETHERNET = 6
  IF_TYPE_ISO88025_TOKENRING = 9
  MIB_IF_TYPE_PPP = 23
  MIB_IF_TYPE_LOOPBACK = 24
  MIB_IF_TYPE_SLIP = 28
  IF_TYPE_IEEE80211 = 71
End Enum
End Namespace
