' Polls registered folders on a background thread for files that match a mask, reads each file's
' non-empty lines and hands them to GotFile handlers. AddListener registers folder and mask pairs,
' and StartListen launches DoWork. DoWork first deletes the files already present, then rescans
' every pair oldest first until StopListen clears the running flag. Each file read is deleted, or,
' with DontDeleteFile set, remembered by its write time.
Imports System.IO
Imports System.Threading

Public Class cTextFileListener

    Public Class cListener
        Public m_szPath As String
        Public m_szExt As String

        Public Sub New(ByVal szPath As String, ByVal szExt As String)
            m_szPath = szPath
            m_szExt = szExt
        End Sub
    End Class

    ''' <summary>
    ''' Keyed as path:mask, so registering the same pair again is ignored.
    ''' </summary>
    Private m_arrExtWatcher As New Hashtable
    Private m_bRunning As Boolean = False
    Private m_objThread As System.Threading.Thread = Nothing
    Private m_bDontDeleteFile As Boolean
    ''' <summary>
    ''' Keys combine a file path and its write-time ticks; the shown code only adds to this table.
    ''' </summary>
    Private m_arrReported As New Hashtable

    Public Class TextFileEventArgs
        Inherits System.EventArgs
        Private m_szFile As String
        Private m_arrLines As ArrayList

        Public ReadOnly Property FileName() As String
            Get
                If m_szFile Is Nothing Then Return String.Empty
                Return m_szFile
            End Get
        End Property

        Public ReadOnly Property LinesArray() As ArrayList
            Get
                Return m_arrLines
            End Get
        End Property

        Public Sub New(ByVal szFile As String, ByVal arrLines As ArrayList)
            m_szFile = szFile
            m_arrLines = arrLines
        End Sub
    End Class
    Public Event GotFile(ByVal sender As Object, ByVal e As TextFileEventArgs)

    Public Property DontDeleteFile() As Boolean
        Get
            Return m_bDontDeleteFile
        End Get
        Set(ByVal value As Boolean)
            m_bDontDeleteFile = value
        End Set
    End Property

    Public Sub AddListener(ByVal szPath As String, ByVal szMask As String)
        Dim szKey As String = szPath & ":" & szMask
        SyncLock m_arrExtWatcher.SyncRoot
            If m_arrExtWatcher.ContainsKey(szKey) = False Then
                m_arrExtWatcher.Add(szKey, New cListener(szPath, szMask))
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Copies the table under its lock so DoWork can enumerate while AddListener adds. Pairs added
    ''' during a run are scanned from the next pass.
    ''' </summary>
    Private Function GetListeners() As Hashtable
        SyncLock m_arrExtWatcher.SyncRoot
            Return CType(m_arrExtWatcher.Clone(), Hashtable)
        End SyncLock
    End Function

    ''' <summary>
    ''' Waits at most 11 sleeps of 500 ms, about 5.5 s, and then drops the reference even if the
    ''' thread is still alive, for example inside a slow GotFile handler. That thread exits the next
    ''' time it reads the flag.
    ''' </summary>
    Public Sub StopListen()
        m_bRunning = False
        Dim sCounter As Short = 0
        If m_objThread Is Nothing = False Then
            While m_objThread.IsAlive
                Thread.Sleep(500)
                m_bRunning = False
                sCounter = sCounter + 1
                If sCounter > 10 Then Exit While
            End While
            m_objThread = Nothing
        End If
    End Sub

    Public Sub StartListen()
        StopListen()

        If m_arrExtWatcher.Count > 0 Then
            m_bRunning = True
            If m_objThread Is Nothing Then
                m_objThread = New Thread(AddressOf DoWork)
                m_objThread.Name = "cTextFileListener.DoWork"
                m_objThread.Start()
            End If
        End If
    End Sub

    Private Sub DoWork()
        Dim objListener As cListener
        Dim arrFiles As ArrayList

        ' Files already waiting are deleted unread, even when DontDeleteFile is set, so only later
        ' arrivals are reported. Pairs added after start skip this purge.
        For Each o As DictionaryEntry In GetListeners()
            objListener = CType(o.Value, cListener)
            arrFiles = cUtilities.GetFiles(objListener.m_szPath, objListener.m_szExt, clsCompareFileInfo.eSortOrder.eOldestFirst)
            If arrFiles Is Nothing = False Then
                For Each s As String In arrFiles
                    cUtilities.DeleteFile(s)
                Next
            End If
        Next

        While m_bRunning
            For Each o As DictionaryEntry In GetListeners()
                objListener = CType(o.Value, cListener)
                arrFiles = cUtilities.GetFiles(objListener.m_szPath, objListener.m_szExt, clsCompareFileInfo.eSortOrder.eOldestFirst)
                If arrFiles Is Nothing = False Then
                    For Each szFile As String In arrFiles
                        Dim szReported As String = szFile & "|" & File.GetLastWriteTimeUtc(szFile).Ticks
                        If m_arrReported.ContainsKey(szReported) Then Continue For
                        Dim objReader As StreamReader = cUtilities.OpenFileStreamReader(szFile)
                        Dim arrLines As New ArrayList
                        If objReader Is Nothing = False Then
                            Dim szLine As String = String.Empty
                            ' szLine starts as Empty only so the loop is entered. Reading stops
                            ' when ReadLine returns Nothing, and blank lines are dropped.
                            While szLine Is Nothing = False
                                szLine = objReader.ReadLine
                                If szLine Is Nothing = False AndAlso szLine.Length > 0 Then
                                    arrLines.Add(szLine)
                                End If
                            End While
                        End If
                        cUtilities.CloseStreamReader(objReader)

                        ' The file is deleted before GotFile is raised, so handlers get the lines
                        ' but cannot reopen the file. A file kept by DontDeleteFile is recorded with
                        ' its write time, so it is read again only once it is rewritten.
                        If Me.DontDeleteFile = False Then
                            cUtilities.DeleteFile(szFile)
                        Else
                            m_arrReported(szReported) = True
                        End If

                        ' A file that is empty or holds only blank lines raises no event, but it
                        ' is still deleted or recorded above.
                        If arrLines.Count > 0 Then
                            ' Handlers run on the worker thread, and the next file waits until
                            ' they return.
                            RaiseEvent GotFile(Me, New TextFileEventArgs(szFile, arrLines))
                        End If
                    Next
                End If
            Next
            Thread.Sleep(10)
        End While
    End Sub
End Class
