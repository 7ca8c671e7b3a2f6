' Wraps one phidget22 native RFID channel for managed callers. CreateHandle must run first to fill
' the native handle chandle, which every wrapper shares. The configuration properties are then set
' on it, Open starts the channel and Close stops it, while Finalize frees the handle when the
' object is collected. Each native call goes through a StdCall DllImport declaration that returns
' an ErrorCode. Open and CreateHandle turn that code into a Boolean plus message, and the
' properties keep it only locally. GetLastTag copies the tag text out of an unmanaged buffer
' through the nested UTF8Marshaler.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Public Class RFID
  Private Shared _InvokeEventCallbacks As Boolean = False
  ''' <summary>
  ''' Pairs tag text with its protocol; GetLastTag builds it field by field from the native results
  ''' instead of having it marshaled whole.
  ''' </summary>
  <StructLayout(LayoutKind.Sequential)>
  Structure RFIDTag
    <MarshalAs(UnmanagedType.LPStr)>
    Public TagString As String
    Public Protocol As RFIDProtocol
  End Structure

  Public Const AnyChannel As Integer = -1
  Public Const AnyHubPort As Integer = -1
  Public Const AnyLabel As String = Nothing
  ''' <summary>
  ''' -1 is the value ConnectToReader in cPhidgetsReader writes to DeviceSerialNumber before
  ''' opening.
  ''' </summary>
  Public Const AnySerialNumber As Integer = -1
  ''' <summary>
  ''' Native channel handle, IntPtr.Zero until CreateHandle succeeds; Close and Finalize skip their
  ''' native calls while it is still zero.
  ''' </summary>
  Friend chandle As IntPtr
  Public Const DefaultTimeout As Integer = 1000
  Public Const InfiniteTimeout As Integer = 0

  ''' <summary>
  ''' Chooses how Finalize frees chandle: True calls Phidget_release, False calls
  ''' PhidgetRFID_delete.
  ''' </summary>
  Friend managerPhidget As Boolean
  Private m_bTagAsHex As Boolean
  ''' <summary>
  ''' ByRef lets the callee overwrite the variable passed, which is why Finalize hands it a copy of
  ''' chandle rather than the field.
  ''' </summary>
  <DllImport("phidget22", CallingConvention:=CallingConvention.StdCall)>
  Public Shared Function Phidget_release(
                          ByRef phid As IntPtr) As ErrorCode

  End Function
  <DllImport("phidget22", CallingConvention:=CallingConvention.StdCall)>
  Public Shared Function Phidget_resetLibrary() As ErrorCode

  End Function
  ''' <summary>
  ''' Writes the new handle into the ByRef argument; CreateHandle passes chandle itself so the field
  ''' receives it.
  ''' </summary>
  <DllImport("phidget22", CallingConvention:=CallingConvention.StdCall)>
  Public Shared Function PhidgetRFID_create(
                          <Out> ByRef phid As IntPtr) As ErrorCode

  End Function
  <DllImport("phidget22", CallingConvention:=CallingConvention.StdCall)>
  Public Shared Function PhidgetRFID_getAntennaEnabled(
                          ByVal phid As IntPtr,
                          <Out> ByRef AntennaEnabled As Boolean) As ErrorCode

  End Function
  <DllImport("phidget22", CallingConvention:=CallingConvention.StdCall)>
  Public Shared Function Phidget_open(
                          ByVal phid As IntPtr) As ErrorCode

  End Function
  <DllImport("phidget22", CallingConvention:=CallingConvention.StdCall)>
  Public Shared Function PhidgetRFID_setAntennaEnabled(
                          ByVal phid As IntPtr,
                          ByVal AntennaEnabled As Boolean) As ErrorCode

  End Function
  <DllImport("phidget22", CallingConvention:=CallingConvention.StdCall)>
  Public Shared Function PhidgetRFID_delete(
                          ByRef phid As IntPtr) As ErrorCode

  End Function
  <DllImport("phidget22", CallingConvention:=CallingConvention.StdCall)>
  Public Shared Function Phidget_close(
                          ByVal phid As IntPtr) As ErrorCode

  End Function
  ''' <summary>
  ''' Fills the caller-owned unmanaged buffer tagString, whose capacity goes in tagStringLen, and
  ''' writes the protocol through the out parameter.
  ''' </summary>
  <DllImport("phidget22", CallingConvention:=CallingConvention.StdCall)>
  Public Shared Function PhidgetRFID_getLastTag(
                          ByVal phid As IntPtr,
                          ByVal tagString As IntPtr,
                          ByVal tagStringLen As IntPtr,
                          <Out> ByRef protocol As RFIDProtocol) As ErrorCode

  End Function
  <DllImport("phidget22", CallingConvention:=CallingConvention.StdCall)>
  Public Shared Function PhidgetRFID_getTagPresent(
                          ByVal phid As IntPtr,
                          <Out> ByRef TagPresent As Boolean) As ErrorCode

  End Function
  <DllImport("phidget22", CallingConvention:=CallingConvention.StdCall)>
  Public Shared Function Phidget_getAttached(
                          ByVal phid As IntPtr,
                          <Out> ByRef Attached As Boolean) As ErrorCode

  End Function
  <DllImport("phidget22", CallingConvention:=CallingConvention.StdCall)>
  Public Shared Function Phidget_getIsLocal(
                          ByVal phid As IntPtr,
                          <Out> ByRef IsLocal As Boolean) As ErrorCode

  End Function
  <DllImport("phidget22", CallingConvention:=CallingConvention.StdCall)>
  Public Shared Function Phidget_setIsLocal(
                          ByVal phid As IntPtr,
                          ByVal IsLocal As Boolean) As ErrorCode

  End Function
  <DllImport("phidget22", CallingConvention:=CallingConvention.StdCall)>
  Public Shared Function Phidget_getChannel(
                          ByVal phid As IntPtr,
                          <Out> ByRef Channel As Integer) As ErrorCode

  End Function
  <DllImport("phidget22", CallingConvention:=CallingConvention.StdCall)>
  Public Shared Function Phidget_getIsHubPortDevice(
                          ByVal phid As IntPtr,
                          <Out> ByRef IsHubPortDevice As Boolean) As ErrorCode

  End Function
  <DllImport("phidget22", CallingConvention:=CallingConvention.StdCall)>
  Public Shared Function Phidget_setIsHubPortDevice(
                          ByVal phid As IntPtr,
                          ByVal IsHubPortDevice As Boolean) As ErrorCode

  End Function
  <DllImport("phidget22", CallingConvention:=CallingConvention.StdCall)>
  Public Shared Function Phidget_setChannel(
                          ByVal phid As IntPtr,
                          ByVal Channel As Integer) As ErrorCode

  End Function
  <DllImport("phidget22", CallingConvention:=CallingConvention.StdCall)>
  Public Shared Function Phidget_getDeviceSerialNumber(
                          ByVal phid As IntPtr,
                          <Out> ByRef DeviceSerialNumber As Integer) As ErrorCode

  End Function
  <DllImport("phidget22", CallingConvention:=CallingConvention.StdCall)>
  Public Shared Function Phidget_setDeviceSerialNumber(
                          ByVal phid As IntPtr,
                          ByVal DeviceSerialNumber As Integer) As ErrorCode

  End Function
  <DllImport("phidget22", CallingConvention:=CallingConvention.StdCall)>
  Public Shared Function Phidget_getHubPort(
                          ByVal phid As IntPtr,
                          <Out> ByRef HubPort As Integer) As ErrorCode

  End Function
  <DllImport("phidget22", CallingConvention:=CallingConvention.StdCall)>
  Public Shared Function Phidget_setHubPort(
                          ByVal phid As IntPtr,
                          ByVal HubPort As Integer) As ErrorCode

  End Function

  ''' <summary>
  ''' Makes no native call; the object has no handle until CreateHandle runs.
  ''' </summary>
  Public Sub New()


  End Sub

  ''' <summary>
  ''' Like every native-backed property here, the getter returns whatever the out parameter holds,
  ''' and a thrown exception leaves it at the default False; the ErrorCode in res is not passed on,
  ''' and the setter reports nothing either way.
  ''' </summary>
  Public Property IsHubPortDevice As Boolean
    Get
      Dim res As ErrorCode
      Dim _retVal As Boolean
      Try
        res = Phidget_getIsHubPortDevice(chandle, _retVal)
      Catch
        res = ErrorCode.Fault

      End Try
      Return _retVal
    End Get
    Set(ByVal value As Boolean)

      Dim res As ErrorCode
      Try
        res = Phidget_setIsHubPortDevice(chandle, value)
      Catch
        res = ErrorCode.Fault

      End Try
    End Set
  End Property

  ''' <summary>
  ''' Returns True only when Phidget_open returns Success (0). Otherwise szError holds the exception
  ''' message if the call threw, or the error code after "Error Code: ", and the result is False.
  ''' </summary>
  Public Function Open(ByRef szError As String) As Boolean
    szError = String.Empty

    Dim res As ErrorCode
    Try
      res = Phidget_open(chandle)
    Catch ex As Exception
      szError = ex.Message
      res = ErrorCode.Fault
    End Try

    If res <> 0 Then
      If szError.Length = 0 Then
        szError = "Error Code: " & res
      End If
      Return False
    Else
      Return True
    End If
  End Function

  ''' <summary>
  ''' A read that throws returns 0, which looks the same as hub port 0.
  ''' </summary>
  Public Property HubPort As Integer
    Get
      Dim res As ErrorCode
      Dim _retVal As Integer
      Try
        res = Phidget_getHubPort(chandle, _retVal)
      Catch
        res = ErrorCode.Fault

      End Try
      Return _retVal
    End Get
    Set(ByVal value As Integer)

      Dim res As ErrorCode
      Try
        res = Phidget_setHubPort(chandle, value)
      Catch
        res = ErrorCode.Fault

      End Try
    End Set
  End Property

  ''' <summary>
  ''' chandle is not cleared here, so the native handle stays allocated until Finalize frees it.
  ''' </summary>
  Public Sub Close()
    If chandle <> IntPtr.Zero Then

      Dim res As ErrorCode
      Try
        res = Phidget_close(chandle)
      Catch
        res = ErrorCode.Fault

      End Try
    End If
  End Sub

  ''' <summary>
  ''' ConnectToReader sets this to True before Open.
  ''' </summary>
  Public Property IsLocal As Boolean
    Get

      Dim res As ErrorCode
      Dim _retVal As Boolean
      Try
        res = Phidget_getIsLocal(chandle, _retVal)
      Catch
        res = ErrorCode.Fault

      End Try
      Return _retVal
    End Get
    Set(ByVal value As Boolean)

      Dim res As ErrorCode
      Try
        res = Phidget_setIsLocal(chandle, value)
      Catch
        res = ErrorCode.Fault

      End Try
    End Set
  End Property

  Public Property Channel As Integer
    Get

      Dim res As ErrorCode
      Dim _retVal As Integer
      Try
        res = Phidget_getChannel(chandle, _retVal)
      Catch
        res = ErrorCode.Fault

      End Try
      Return _retVal
    End Get
    Set(ByVal value As Integer)

      Dim res As ErrorCode
      Try
        res = Phidget_setChannel(chandle, value)
      Catch
        res = ErrorCode.Fault

      End Try
    End Set
  End Property

  ''' <summary>
  ''' A read that throws returns 0; ConnectToReader writes -1 here before Open.
  ''' </summary>
  Public Property DeviceSerialNumber As Integer
    Get

      Dim res As ErrorCode
      Dim _retVal As Integer
      Try
        res = Phidget_getDeviceSerialNumber(chandle, _retVal)
      Catch
        res = ErrorCode.Fault

      End Try
      Return _retVal
    End Get
    Set(ByVal value As Integer)

      Dim res As ErrorCode
      Try
        res = Phidget_setDeviceSerialNumber(chandle, value)
      Catch
        res = ErrorCode.Fault

      End Try
    End Set
  End Property

  ''' <summary>
  ''' Every other member passes chandle, so this must succeed first. On failure szError gets the
  ''' exception message or the error code text and False is returned.
  ''' </summary>
  Public Function CreateHandle(ByRef szError As String) As Boolean
    szError = String.Empty

    Dim res As ErrorCode
    Try
      res = PhidgetRFID_create(chandle)
    Catch ex As Exception
      szError = ex.Message
      res = ErrorCode.Fault
    End Try

    If res <> 0 Then
      If szError.Length = 0 Then
        szError = "Error Code: " & res
      End If
      Return False
    Else
      szError = ""
      Return True
    End If
  End Function

  ''' <summary>
  ''' Runs on the finalizer thread, so every failure is caught and ignored so that no exception
  ''' leaves it; a copy of chandle is passed because both free functions take the handle ByRef.
  ''' </summary>
  Protected Overrides Sub Finalize()
    Try
      Dim handleCopy As IntPtr

      If Me.managerPhidget Then
        If chandle <> IntPtr.Zero Then
          Try
            handleCopy = chandle
            Phidget_release(handleCopy)
          Catch
          End Try
        End If
      Else
        If chandle <> IntPtr.Zero Then
          Try
            handleCopy = chandle
            PhidgetRFID_delete(handleCopy)
          Catch
          End Try
        End If
      End If

    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Allocates a 25-byte unmanaged buffer, lets the native call write the tag into it, and frees it
  ''' on both the failure and success paths. On a nonzero result it returns an empty TagString with
  ''' the protocol from the call, or 0 if the call threw. On success the text is read up to its
  ''' first zero byte as UTF-8, so bytes 0x31 0x35 0x00 give "15".
  ''' </summary>
  Public Function GetLastTag() As RFIDTag

    Dim res As ErrorCode
    Dim _protocol As RFIDProtocol
    Dim buffer As System.IntPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(25)
    ' Passed as IntPtr so its width follows the process pointer size.
    Dim tagStringLen As New IntPtr(25)
    Try

      res = PhidgetRFID_getLastTag(chandle, buffer, tagStringLen, _protocol)
    Catch
      res = ErrorCode.Fault

    End Try

    If res <> 0 Then
      Runtime.InteropServices.Marshal.FreeHGlobal(buffer)
      Dim EmptyStruct As New RFIDTag
      EmptyStruct.TagString = String.Empty
      EmptyStruct.Protocol = _protocol
      Return EmptyStruct
    End If
    Dim _tagString As String = UTF8Marshaler.Instance.MarshalNativeToManaged(buffer)

    Dim RetStruct As New RFIDTag

    RetStruct.TagString = _tagString
    RetStruct.Protocol = _protocol

    Runtime.InteropServices.Marshal.FreeHGlobal(buffer)
    Return RetStruct

  End Function
  ''' <summary>
  ''' Kept only in managed memory and never sent to the device; cPhidgetsReader reads it to choose
  ''' between the raw tag string and ConvertHexToNo.
  ''' </summary>
  Public Property TagAsHex() As Boolean
    Get
      Return m_bTagAsHex
    End Get
    Set(value As Boolean)
      m_bTagAsHex = value
    End Set
  End Property

  ''' <summary>
  ''' Returns False when the call throws; cPhidgetsReader checks it before each tag read and before
  ''' Close.
  ''' </summary>
  Public ReadOnly Property Attached As Boolean
    Get

      Dim res As ErrorCode
      Dim _retVal As Boolean
      Try
        res = Phidget_getAttached(chandle, _retVal)
      Catch
        res = ErrorCode.Fault

      End Try
      Return _retVal
    End Get
  End Property

  Public Property AntennaEnabled As Boolean
    Get

      Dim res As ErrorCode
      Dim _retVal As Boolean
      Try
        res = PhidgetRFID_getAntennaEnabled(chandle, _retVal)
      Catch
        res = ErrorCode.Fault

      End Try
      Return _retVal
    End Get
    Set(ByVal value As Boolean)

      Dim res As ErrorCode
      Try
        res = PhidgetRFID_setAntennaEnabled(chandle, value)
      Catch
        res = ErrorCode.Fault

      End Try
    End Set
  End Property

  ''' <summary>
  ''' GetCardData calls GetLastTag only while this reads True.
  ''' </summary>
  Public ReadOnly Property TagPresent As Boolean
    Get

      Dim res As ErrorCode
      Dim _retVal As Boolean
      Try
        res = PhidgetRFID_getTagPresent(chandle, _retVal)
      Catch
        res = ErrorCode.Fault

      End Try
      Return _retVal
    End Get
  End Property

  ''' <summary>
  ''' Converts between managed strings and zero-terminated UTF-8 in unmanaged memory; the private
  ''' constructor leaves Instance as the only way to get one.
  ''' </summary>
  Friend Class UTF8Marshaler
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The returned buffer holds the UTF-8 bytes plus a terminating zero, so "ab" takes 3 bytes.
    ''' The caller owns it and must release it with Marshal.FreeHGlobal, and Nothing maps to
    ''' IntPtr.Zero.
    ''' </summary>
    Public Function MarshalManagedToNative(ManagedObj As String) As IntPtr
      If ManagedObj Is Nothing Then
        Return IntPtr.Zero
      End If
      Dim utf8Str As Byte() = System.Text.Encoding.UTF8.GetBytes(ManagedObj)
      Dim buffer As IntPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(System.Runtime.InteropServices.Marshal.SizeOf(GetType(Byte)) * (utf8Str.Length + 1))
      Runtime.InteropServices.Marshal.Copy(utf8Str, 0, buffer, utf8Str.Length)
      Runtime.InteropServices.Marshal.WriteByte(buffer, utf8Str.Length, 0)
      Return buffer
    End Function

    ''' <summary>
    ''' Counts bytes up to the first zero, so the source must be zero-terminated; a zero pointer
    ''' returns Nothing rather than an empty string.
    ''' </summary>
    Public Function MarshalNativeToManaged(pNativeData As IntPtr) As String
      If pNativeData = IntPtr.Zero Then
        Return Nothing
      End If
      Dim nativeDataLen As Integer = 0
      While System.Runtime.InteropServices.Marshal.ReadByte(pNativeData, nativeDataLen) > 0
        nativeDataLen += 1
      End While
      Dim utf8Str As Byte() = New Byte(nativeDataLen - 1) {}
      Runtime.InteropServices.Marshal.Copy(pNativeData, utf8Str, 0, nativeDataLen)
      Dim data As String = System.Text.Encoding.UTF8.GetString(utf8Str)
      Return data
    End Function

    ''' <summary>
    ''' Created on first access, with no locking around the check.
    ''' </summary>
    Public Shared ReadOnly Property Instance() As UTF8Marshaler
      Get
        If instanceobj Is Nothing Then
          instanceobj = New UTF8Marshaler()
        End If
        Return instanceobj
      End Get
    End Property

    Private Shared instanceobj As UTF8Marshaler
  End Class

  ''' <summary>
  ''' Result codes of the native calls; Success is 0, the value Open, CreateHandle and GetLastTag
  ''' compare res against, and each Description attribute gives display text.
  ''' </summary>
  Public Enum ErrorCode
    <Description("Access (Permission) Issue")> Access = &H7
    <Description("Bad Credential")> BadPassword = &H25
    <Description("Bad Version")> BadVersion = &H37
    <Description("Broken Pipe")> BrokenPipe = &H29
    <Description("Resource Busy")> Busy = &H9
    <Description("Closed")> Closed = &H38
    <Description("Connection Refused")> ConnectionRefused = &H23
    <Description("Connection Reset")> ConnectionReset = &H2E
    <Description("Duplicate")> Duplicate = &H1B
    <Description("End of File")> EndOfFile = &H1F
    <Description("Object Exists")> Exists = &HA
    <Description("Failsafe Triggered")> Failsafe = &H3B
    ''' <summary>
    ''' Each wrapper here stores this in res when the native call throws.
    ''' </summary>
    <Description("Address Issue")> Fault = &H8
    <Description("File too Big")> FileTooBig = &H11
    <Description("No route to host")> HostUnreachable = &H30
    <Description("Op Interrupted")> Interrupted = &H4
    <Description("Invalid")> Invalid = &HD
    <Description("Invalid Argument")> InvalidArgument = &H15
    <Description("Invalid or Unexpected Packet")> InvalidPacket = &H35
    <Description("IO Issue")> IO = &H5
    <Description("Object is a directory")> IsDirectory = &HC
    <Description("Object is not a directory")> IsNotDirectory = &HB
    <Description("Keep Alive Failure")> KeepAlive = &H3A
    <Description("Name Resolution Failure")> NameResolutionFailure = &H2C
    <Description("Network Unavailable")> NetworkUnavailable = &H2D
    <Description("Memory Issue")> NoMemory = &H6
    <Description("Not enough space")> NoSpace = &H10
    <Description("No Such Device")> NoSuchDevice = &H28
    <Description("No Such Entity")> NoSuchEntity = &H2
    <Description("Device not Attached")> NotAttached = &H34
    <Description("Not Configured")> NotConfigured = &H39
    <Description("Not Empty")> NotEmpty = &H1A
    <Description("Not Permitted")> NotPermitted = &H1
    <Description("Read Only Object")> [ReadOnly] = &H13
    <Description("Read Only Filesystem")> ReadOnlyFilesystem = &H12
    <Description("Success")> Success = &H0
    <Description("Timed Out")> Timeout = &H3
    <Description("Argument List Too Long")> TooBig = &H36
    <Description("Too many open files")> TooManyFiles = &HF
    <Description("Too many open files in system")> TooManyFilesSystem = &HE
    <Description("Try again")> TryAgain = &H16
    <Description("Unexpected Error")> Unexpected = &H1C
    <Description("Unknown or Invalid Value")> UnknownValue = &H33
    <Description("Operation Not Supported")> Unsupported = &H14
    <Description("Wrong Device")> WrongDevice = &H32
  End Enum

  ''' <summary>
  ''' Protocol values reported by PhidgetRFID_getLastTag.
  ''' </summary>
  Public Enum RFIDProtocol
    EM4100 = 1
    ISO11785_FDX_B = 2
    PhidgetTAG = 3
  End Enum

End Class
