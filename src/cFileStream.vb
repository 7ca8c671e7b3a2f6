' Wraps a raw OS file or device handle in a FileStream and offers three ways to read from it. Read
' is a plain blocking read. ReadWithTimeOut retries short asynchronous reads through the nested
' cTimeOutReader until a deadline. BeginRead's completion callback raises ReadComplete, or
' DeviceDisconnected on a matching disconnect message. Errors are caught rather than thrown, and
' are reported through return values and the shared LastError text. ClosePort or Dispose releases
' the stream and handle; after either, callbacks raise no events and reads return failure values.
Imports System.IO
Imports Microsoft.Win32.SafeHandles
Imports System.Threading


Public Class cFileStream
  Implements IDisposable

  ''' <summary>
  ''' Set to Nothing by ClosePort and Dispose; methods that check it for Nothing then do nothing,
  ''' while Read reports -1.
  ''' </summary>
  Private m_objFileStream As IO.FileStream = Nothing
  Private m_szLastError As String = String.Empty
  ''' <summary>
  ''' Raw handle kept beside the SafeFileHandle so each cTimeOutReader can pass it to CancelIOEx
  ''' when a read is abandoned.
  ''' </summary>
  Private m_iHandle As IntPtr
  Private ReadOnly m_eFileAccess As FileAccess
  Private ReadOnly m_iBufferSize As Integer
  Private ReadOnly m_bisAsync As Boolean
  ''' <summary>
  ''' True from just before BeginRead issues the read until ReadCompleted finishes, and reset if
  ''' BeginRead fails.
  ''' </summary>
  Private m_bReadOperationPending As Boolean = False


  ''' <summary>
  ''' Cleared only by ClosePort; ReadCompleted raises no events once it is False.
  ''' </summary>
  Private m_bPortOpen As Boolean
  Private m_CurrentSafeHandle As SafeFileHandle = Nothing

  Event ReadComplete(ByVal sender As Object, ByVal e As ReadEventArgs)
  Event DeviceDisconnected(ByVal sender As Object, ByVal e As EventArgs)

  ''' <summary>
  ''' Both timeouts are in seconds; ReadWithTimeOut uses the read value both as its overall deadline
  ''' and as each attempt's wait.
  ''' </summary>
  Private m_iReadTimeOut As Integer = 5
  Private m_iWriteTimeOut As Integer = 5

  Public Property WriteTimeOut As Integer
    Get
      Return (m_iWriteTimeOut)
    End Get
    Set(value As Integer)
      m_iWriteTimeOut = value
    End Set
  End Property

  Public Property ReadTimeOut As Integer
    Get
      Return (m_iReadTimeOut)
    End Get
    Set(value As Integer)
      m_iReadTimeOut = value
    End Set
  End Property

  Public Sub New(ByRef handle As System.IntPtr, fileaccess As System.IO.FileAccess, buffersize As Integer, isasync As Boolean)
    m_iHandle = handle
    m_eFileAccess = fileaccess
    m_iBufferSize = buffersize
    m_bisAsync = isasync

    ' With ownsHandle True, closing this SafeFileHandle or the stream built on it also closes the
    ' OS handle passed in.
    m_CurrentSafeHandle = New Microsoft.Win32.SafeHandles.SafeFileHandle(m_iHandle, True)

    If (m_CurrentSafeHandle IsNot Nothing) Then
      m_objFileStream = New IO.FileStream(m_CurrentSafeHandle, m_eFileAccess, m_iBufferSize, m_bisAsync)
    End If

    m_bPortOpen = True

  End Sub

  Public Function Read(ByVal array() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer


    Try
      ' Blocks until the stream returns data; any exception, including a Nothing stream after
      ' ClosePort, yields -1 instead of being thrown.
      Dim iRetVal As Integer = m_objFileStream.Read(array, offset, count)

      Return iRetVal
    Catch ex As Exception

      Return (-1)
    End Try





  End Function

  ReadOnly Property ReadOperationPending As Boolean
    Get
      Return (m_bReadOperationPending)
    End Get
  End Property

  ''' <summary>
  ''' Each attempt runs a new cTimeOutReader that waits up to ReadTimeOut seconds, and attempts
  ''' returning under one byte are repeated until the deadline passes. With ReadTimeOut 5, a first
  ''' attempt that times out after 5 s already reaches the deadline, so no retry runs. One returning
  ''' 0 after 1 s is retried for about 4 more seconds. The result can be 0 or -1 when nothing
  ''' arrived.
  ''' </summary>
  Public Function ReadWithTimeOut(ByRef array() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
    m_szLastError = String.Empty

    Dim objStopTime As DateTime = DateTime.Now
    Dim objEndTime As DateTime
    objEndTime = objStopTime.AddSeconds(Me.ReadTimeOut)

    Dim iBytesRead As Integer = 0

    ' A fresh reader is needed per attempt because its Read closes the wait handle on exit.
    Dim objReader As New cTimeOutReader(m_objFileStream, m_iHandle, Me.ReadTimeOut)
    objReader.Read(array, offset, count)
    m_szLastError = objReader.LastError

    iBytesRead = objReader.BytesRead

    If (iBytesRead < 1) Then
      While Date.Now < objEndTime
        m_szLastError = String.Empty
        objReader = New cTimeOutReader(m_objFileStream, m_iHandle, Me.ReadTimeOut)
        objReader.Read(array, offset, count)
        m_szLastError = objReader.LastError
        iBytesRead = objReader.BytesRead
        If (iBytesRead > 0) Then
          Exit While
        End If
      End While
    End If


    Return (iBytesRead)
  End Function

  Public ReadOnly Property LastError As String
    Get
      If m_szLastError Is Nothing Then
        Return (String.Empty)
      Else
        Return (m_szLastError)
      End If
    End Get

  End Property

  Public Function BeginRead(array() As Byte, offset As Integer, numbytes As Integer, stateobject As Object) As Boolean

    Dim bOK As Boolean = False
    If (m_bReadOperationPending) Then
    End If


    Try
      ' Set before the call so that a completion running ReadCompleted before BeginRead returns
      ' still leaves the flag cleared.
      m_bReadOperationPending = True
      ' The state object is what ReadCompleted casts back to Byte() and hands to ReadComplete
      ' handlers, so callers pass the target array here to receive the data.
      m_objFileStream.BeginRead(array, offset, numbytes, AddressOf ReadCompleted, stateobject)
      bOK = True
    Catch ex As Exception
      m_szLastError = "BeginRead Ex: " + ex.Message
      bOK = False
    End Try

    If (Not bOK) Then
      m_bReadOperationPending = False
    End If


    Return (bOK)
  End Function


  ''' <summary>
  ''' Runs when a BeginRead completes. The count from EndRead is not passed on; handlers get the
  ''' state array and an error flag. Any EndRead exception closes the port. Only an exception whose
  ''' message contains "the device is not connected", compared in lower case, also raises
  ''' DeviceDisconnected. Nothing is raised if the port was closed first.
  ''' </summary>
  Protected Sub ReadCompleted(ByVal iResult As IAsyncResult)
    Dim arrSafe As Byte() = Nothing
    Dim bError As Boolean = False
    Try
      ' A state object that is not a byte array lands in the Catch, so the event carries a Nothing
      ' array marked as an error.
      arrSafe = CType(iResult.AsyncState, Byte())
    Catch ex As Exception
      m_szLastError = "ReadCompleted Ex: " + ex.Message
      bError = True
      arrSafe = Nothing
    End Try

    Dim szDisconnected As String = String.Empty

    If (m_objFileStream IsNot Nothing) Then
      If (m_bPortOpen) Then
        Try
          m_objFileStream.EndRead(iResult)
        Catch ex As Exception
          m_szLastError = "ReadCompleted EndRead Ex: " + ex.Message
          szDisconnected = ex.Message
          bError = True
        End Try

        If (szDisconnected.Length > 0) Then
          '
          ' Handle Exception here. For example:
          '
          Me.ClosePort()

          If (szDisconnected.ToLower().IndexOf("the device is not connected") > -1) Then
            RaiseEvent DeviceDisconnected(Me, New EventArgs())

          End If


        Else
          RaiseEvent ReadComplete(Me, New cFileStream.ReadEventArgs(arrSafe, bError))
        End If
      End If

    End If

    ' Cleared on every path, including when the stream was already gone, so a new BeginRead can be
    ' issued.
    m_bReadOperationPending = False
  End Sub



  ''' <summary>
  ''' Flushes the internal buffer and immediately writes the buffer's current information to the device
  ''' </summary>
  ''' <returns>True if flush successful, false if not</returns>
  Public Function Flush() As Boolean
    ' Returns False both when there is no stream and when Flush throws; the exception text is not
    ' stored in LastError.
    Dim bRetVal As Boolean = False
    If (m_objFileStream IsNot Nothing) Then
      Try
        m_objFileStream.Flush()
        bRetVal = True
      Catch ex As Exception

      End Try
    End If
    Return (bRetVal)
  End Function

  ''' <summary>
  ''' Unlike Dispose, also clears m_bPortOpen. Each release step is wrapped separately so one
  ''' failure does not skip the rest, and fields are set to Nothing so repeated calls do nothing.
  ''' </summary>
  Public Sub ClosePort()
    m_bPortOpen = False
    If (m_objFileStream IsNot Nothing) Then
      Try
        m_objFileStream.Close()
      Catch ex As Exception

      End Try
      Try
        m_objFileStream.Dispose()
      Catch ex As Exception

      End Try
      m_objFileStream = Nothing
    End If

    If (m_CurrentSafeHandle IsNot Nothing) Then
      Try
        m_CurrentSafeHandle.Close()
      Catch ex As Exception

      End Try
      Try
        m_CurrentSafeHandle.Dispose()
      Catch ex As Exception

      End Try
      m_CurrentSafeHandle = Nothing
    End If

  End Sub

  ''' <summary>
  ''' Blocking write that returns False and sets LastError when the stream is missing or the write
  ''' throws.
  ''' </summary>
  Public Function Write(array As Byte(), offset As Integer, count As Integer) As Boolean
    Dim bRetVal As Boolean = False
    m_szLastError = String.Empty
    If (m_objFileStream IsNot Nothing) Then
      Try
        m_objFileStream.Write(array, offset, count)
        bRetVal = True
      Catch ex As Exception
        m_szLastError = "Write Error: " + ex.Message
        bRetVal = False
      End Try
    Else
      m_szLastError = "Write Error: No FileStream"
    End If
    Return (bRetVal)
  End Function

#Region "IDisposable Support"
  Private disposedValue As Boolean ' To detect redundant calls

  ' IDisposable
  Protected Overridable Sub Dispose(disposing As Boolean)
    ' The disposing flag is not consulted; cleanup runs on the first call only, and m_bPortOpen is
    ' left as it is.
    If Not Me.disposedValue Then
      If (m_objFileStream IsNot Nothing) Then
        Try
          m_objFileStream.Close()
        Catch ex As Exception

        End Try
        Try
          m_objFileStream.Dispose()
        Catch ex As Exception

        End Try
        m_objFileStream = Nothing
      End If


      If (m_CurrentSafeHandle IsNot Nothing) Then
        Try
          m_CurrentSafeHandle.Close()
        Catch ex As Exception

        End Try
        Try
          m_CurrentSafeHandle.Dispose()
        Catch ex As Exception

        End Try
        m_CurrentSafeHandle = Nothing
      End If

    End If
    Me.disposedValue = True
  End Sub

  ' This code added by Visual Basic to correctly implement the disposable pattern.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

#End Region

  ''' <summary>
  ''' Payload for ReadComplete: the state array from BeginRead and whether casting it or ending the
  ''' read failed.
  ''' </summary>
  Public Class ReadEventArgs
    Inherits EventArgs

    Private ReadOnly m_arrBytes As Byte()
    Private ReadOnly m_bError As Boolean

    ReadOnly Property ByteArray As Byte()
      Get
        Return (m_arrBytes)
      End Get
    End Property

    ReadOnly Property HasError As Boolean
      Get
        Return (m_bError)
      End Get
    End Property

    Public Sub New(arrBytes As Byte(), bError As Boolean)
      MyBase.New()
      m_arrBytes = arrBytes
      m_bError = bError

    End Sub
  End Class

  ''' <summary>
  ''' Runs one asynchronous read and blocks the caller on an AutoResetEvent until the completion
  ''' callback signals it or the timeout lapses. On timeout it then cancels I/O on the handle. One
  ''' instance serves one Read call, since Read closes the event.
  ''' </summary>
  Private Class cTimeOutReader
    Private m_iBytesRead As Integer = 0
    Private ReadOnly m_objFileStream As FileStream
    Private ReadOnly m_iHandle As System.IntPtr

    Private m_iReadTimeOut As Integer

    Private ReadOnly m_objWaitHandle As AutoResetEvent

    Private m_bTimeOut As Boolean
    Private m_szLastError As String = ""

    ReadOnly Property TimedOut As Boolean
      Get
        Return (m_bTimeOut)
      End Get
    End Property

    ReadOnly Property BytesRead As Integer
      Get
        Return (m_iBytesRead)

      End Get
    End Property


    Public Sub New(ByRef objFileStream As System.IO.FileStream, ByRef iHandle As System.IntPtr,
                  iReadTimeOut As Integer)
      m_objFileStream = objFileStream
      m_iHandle = iHandle
      m_iReadTimeOut = iReadTimeOut
      m_iBytesRead = 0
      m_bTimeOut = False
      m_objWaitHandle = New AutoResetEvent(False)

      m_szLastError = String.Empty

    End Sub

    Public ReadOnly Property LastError As String
      Get
        If m_szLastError Is Nothing Then
          Return (String.Empty)
        Else
          Return (m_szLastError)
        End If
      End Get

    End Property

    Protected Sub ReadCompletedWithTimeout(ByVal iResult As IAsyncResult)

      Try
        Dim arrBytes As Byte() = CType(iResult.AsyncState, Byte())

      Catch ex As Exception
        m_szLastError = "ReadCompletedWithTimeout: " + ex.Message
      End Try

      Try
        ' Byte count from EndRead; an exception sets it to 0 with the error text, which the caller
        ' treats like no data.
        m_iBytesRead = m_objFileStream.EndRead(iResult)
      Catch ex As Exception
        m_szLastError = "ReadCompletedWithTimeout End: " + ex.Message
        m_iBytesRead = 0
      End Try
      ' Skips signalling when the waiting caller has already recorded a timeout.
      If (Not m_bTimeOut) Then
        Try
          m_objWaitHandle.Set()
        Catch ex As Exception

        End Try
      End If
    End Sub

    Public Sub Read(ByRef array() As Byte, ByVal offset As Integer, ByVal count As Integer)
      Dim iAsyncResult As IAsyncResult = Nothing

      m_bTimeOut = False
      m_iBytesRead = 0

      Try
        iAsyncResult = m_objFileStream.BeginRead(array, offset, count, AddressOf ReadCompletedWithTimeout, array)


      Catch ex As Exception
        m_szLastError = "BeginRead Ex: " + ex.Message
        ' -1 marks a failed start; ReadWithTimeOut treats it like no data and retries.
        m_iBytesRead = -1

      End Try


      If (iAsyncResult IsNot Nothing) Then
        ' Zero or negative timeouts fall back to 5 seconds, then are converted to milliseconds for
        ' WaitOne.
        If (m_iReadTimeOut < 1) Then
          m_iReadTimeOut = 5
        End If

        Try
          ' WaitOne returns False when the interval passes without the callback calling Set, so
          ' False means timed out.
          m_bTimeOut = Not m_objWaitHandle.WaitOne(m_iReadTimeOut * 1000, False)
        Catch ex As Exception
          m_szLastError = "Read Ex: " + ex.Message
          m_bTimeOut = True
        End Try


        ' CancelIOEx receives the raw handle and a zero pointer, both here and when BeginRead
        ' produced no result.
        If (m_bTimeOut) Then
          '
          ' Cancel the Read operation returning and stopping ending.
          '
          NativeMethods.CancelIOEx(m_iHandle, IntPtr.Zero)
        End If

      Else
        '
        ' No asyncresult; better cancel.
        '
        NativeMethods.CancelIOEx(m_iHandle, IntPtr.Zero)

      End If

      ' Closed on every path, which is why ReadWithTimeOut builds a new reader for each attempt.
      If (m_objWaitHandle IsNot Nothing) Then
        Try
          m_objWaitHandle.Close()
        Catch ex As Exception

        End Try
      End If


    End Sub

  End Class


End Class
