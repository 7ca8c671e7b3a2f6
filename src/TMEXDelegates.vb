''' <summary>
''' Declares typed delegate signatures for a family of session-based calls, so code holding one of
''' them can invoke it only with matching argument and return types. Most take an Integer session
''' handle first and return a Short; TMStartSession and TMExtendedStartSession return Integer
''' instead, and TMExtendedStartSession takes sessionOptions ByRef, so the callee can change it.
''' TMReadDefaultPort hands back two Shorts through ByRef parameters, and TMGetTypeVersion fills a
''' caller-supplied StringBuilder. TMBlockIO and TMBlockStream share one signature but remain
''' distinct delegate types, so a value of one cannot be assigned directly to the other.
''' </summary>
Public Delegate Function TMAccess (	ByVal sessionHandle As Integer, ByVal stateBuffer() As Byte) As Short
Public Delegate Function TMBlockIO (	ByVal sessionHandle As Integer, ByVal dataBlock() As Byte, ByVal len As Short) As Short
Public Delegate Function TMBlockStream (	ByVal sessionHandle As Integer, ByVal dataBlock() As Byte, ByVal len As Short) As Short
Public Delegate Function TMClose (ByVal sessionHandle As Integer) As Short
Public Delegate Function TMEndSession (ByVal sessionHandle As Integer) As Short
Public Delegate Function TMExtendedStartSession ( ByVal portNum As Short,  ByVal portType As Short,  ByRef sessionOptions As Integer) As Integer
Public Delegate Function TMFirst (	ByVal sessionHandle As Integer, ByVal stateBuffer() As Byte) As Short
Public Delegate Function TMGetAdapterSpec ( ByVal sessionHandle As Integer, ByVal adapterSpec() As Byte) As Short
Public Delegate Function TMGetTypeVersion ( ByVal portType As Integer,  ByVal sbuff As System.Text.StringBuilder) As Short
Public Delegate Function TMNext (	ByVal sessionHandle As Integer, ByVal stateBuffer() As Byte) As Short
Public Delegate Function TMOneWireCom ( ByVal sessionHandle As Integer, ByVal command As Short, ByVal argument As Short) As Short
Public Delegate Function TMOneWireLevel ( ByVal sessionHandle As Integer, ByVal command As Short, ByVal argument As Short, ByVal changeCondition As Short) As Short
Public Delegate Function TMOverAccess (	ByVal sessionHandle As Integer, ByVal stateBuffer() As Byte) As Short
Public Delegate Function TMProgramPulse (ByVal sessionHandle As Integer) As Short
Public Delegate Function TMReadDefaultPort ( ByRef portTypeRef As Short, ByRef portNumRef As Short) As Short
Public Delegate Function TMRom ( ByVal sessionHandle As Integer, ByVal stateBuffer() As Byte, ByVal ROM() As Short) As Short
Public Delegate Function TMSearch ( ByVal sessionHandle As Integer, ByVal stateBuffer() As Byte, ByVal doResetFlag As Short, ByVal skipResetOnSearchFlag As Short, ByVal searchCommand As Short) As Short
Public Delegate Function TMSetup (ByVal sessionHandle As Integer) As Short
Public Delegate Function TMStartSession ( ByVal i1 As Short) As Integer
Public Delegate Function TMStrongAccess (	ByVal sessionHandle As Integer, ByVal stateBuffer() As Byte) As Short
Public Delegate Function TMStrongAlarmAccess (	ByVal sessionHandle As Integer, ByVal stateBuffer() As Byte) As Short
Public Delegate Function TMTouchBit ( ByVal sessionHandle As Integer, ByVal bitValue As Short) As Short
Public Delegate Function TMTouchByte (	ByVal sessionHandle As Integer,  ByVal byteValue As Short) As Short
Public Delegate Function TMTouchReset (  ByVal sessionHandle As Integer) As Short
Public Delegate Function TMValidSession (	ByVal sessionHandle As Integer) As Short
