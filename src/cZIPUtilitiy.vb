Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Zip.Compression.Streams
Imports System.IO


Public Class cZIPUtilitiy
    ''' <summary>
    ''' Result of ZipByteArray. m_bCompressed tells whether m_arrRet holds a zip archive or the
    ''' caller's original bytes, and m_szError stays empty on every path shown.
    ''' </summary>
    Public Class cZipByteArrayResult
        Public m_bCompressed As Boolean
        Public m_szError As String
        Public m_arrRet() As Byte
    End Class
    ''' <summary>
    ''' One file for CreateZIP to add. FullPath is read from disk, and FileName is the name given to
    ''' the entry inside the archive.
    ''' </summary>
    Public Class cZipAddEntry
        Private ReadOnly m_szFullPath As String = String.Empty
        Private m_szFileName As String = String.Empty
        Public ReadOnly Property FullPath() As String
            Get
                Return m_szFullPath
            End Get
        End Property
        Public ReadOnly Property FileName() As String
            Get
                ' An empty FileName falls back to the name part of FullPath and is cached, so
                ' "C:\data\a.txt" gives "a.txt".
                If m_szFileName.Length = 0 AndAlso m_szFullPath.Length > 0 Then
                    m_szFileName = Path.GetFileName(m_szFullPath)
                End If
                Return m_szFileName
            End Get
        End Property
        Public Sub New(ByVal szFullPath As String, ByVal szFileName As String)
            m_szFullPath = szFullPath
            m_szFileName = szFileName
        End Sub
    End Class
    ''' <summary>
    ''' Compresses the bytes into a zip archive in memory that holds one entry; ExtractByteArray
    ''' reads such an archive back.
    ''' </summary>
    Public Function ZipByteArray(ByVal arrBytes() As Byte) As cZipByteArrayResult
        Dim objRet As cZipByteArrayResult = New cZipByteArrayResult
        objRet.m_szError = String.Empty
        objRet.m_bCompressed = False
        ' The result is pre-filled with the input so that, if the memory stream can't be made, the
        ' caller gets the original bytes with m_bCompressed False.
        objRet.m_arrRet = arrBytes
        Dim pZipOutputStream As ZipOutputStream
        Dim pMemoryStream As MemoryStream
        Try
            pMemoryStream = New MemoryStream()
        Catch ex As Exception
            pMemoryStream = Nothing
        End Try
        If pMemoryStream IsNot Nothing Then
            pZipOutputStream = New ZipOutputStream(pMemoryStream)
            ' Level 3 on the 0–9 deflate scale favours speed over ratio; CreateZIP uses the same
            ' level.
            pZipOutputStream.SetLevel(3)
            Dim newEntry As New ZipEntry("ByteArray") With {.DateTime = DateTime.Now, .Size = arrBytes.Length}
            pZipOutputStream.PutNextEntry(newEntry)
            ' New Byte(4096) has an upper bound of 4096, so the buffer holds 4097 bytes.
            Dim buffer As Byte() = New Byte(4096) {}
            Dim pMemoryStreamSource As New MemoryStream(arrBytes)
            StreamUtils.Copy(pMemoryStreamSource, pZipOutputStream, buffer)
            pZipOutputStream.CloseEntry()
            ' With IsStreamOwner set, closing the zip stream also closes pMemoryStream. That close
            ' must come first so the archive's closing records are written before the bytes are
            ' taken.
            pZipOutputStream.IsStreamOwner = True
            CloseZipOutputStream(pZipOutputStream)
            CloseMemoryStream(pMemoryStreamSource)
            ' MemoryStream.ToArray still returns the contents after the stream is closed, which is
            ' why this works after CloseZipOutputStream.
            objRet.m_arrRet = pMemoryStream.ToArray
            objRet.m_bCompressed = True
            CloseMemoryStream(pMemoryStream)
        End If
        Return objRet
    End Function

    ''' <summary>
    ''' Writes each listed file into a new archive at outPathname, protected with password. Returns
    ''' True when every file was copied; an empty list returns False.
    ''' </summary>
    Public Function CreateZIP(ByVal outPathname As String, ByVal password As String, ByVal arrFiles As ArrayList) As Boolean
        ' Every source must exist before the output is created; one missing file returns False
        ' before outPathname is touched.
        For Each cls As cZipAddEntry In arrFiles
            If cUtilities.FileExists(cls.FullPath) = False Then
                Return False
            End If
        Next
        Dim bOK As Boolean = False
        ' bFoundError marks a partly written archive that must be deleted. If File.Create fails,
        ' neither flag is set and the method returns False with nothing to delete.
        Dim bFoundError As Boolean = False
        Dim fsOut As FileStream
        Try
            fsOut = File.Create(outPathname)
        Catch ex As Exception
            fsOut = Nothing
        End Try
        If fsOut IsNot Nothing Then
            Dim zipStream As ZipOutputStream = New ZipOutputStream(fsOut)
            zipStream.SetLevel(3)
            zipStream.Password = password
            For Each clsAdd As cZipAddEntry In arrFiles
                Dim oFileInfo As FileInfo
                Try
                    oFileInfo = New FileInfo(clsAdd.FullPath)
                Catch ex As Exception
                    oFileInfo = Nothing
                End Try
                If Not (oFileInfo Is Nothing) Then
                    Dim newEntry As ZipEntry
                    ' CleanName turns the display name into the form stored for a zip entry name.
                    Dim fileName As String = ZipEntry.CleanName(clsAdd.FileName)
                    newEntry = New ZipEntry(fileName) With {.DateTime = DateTime.Now, .Size = oFileInfo.Length}
                    zipStream.PutNextEntry(newEntry)
                    Dim buffer As Byte() = New Byte(4096) {}
                    Dim fs As FileStream = Nothing
                    Try
                        fs = File.OpenRead(clsAdd.FullPath)
                    Catch ex As Exception
                        fs = Nothing
                    End Try
                    If Not (fs Is Nothing) Then
                        StreamUtils.Copy(fs, zipStream, buffer)
                        bOK = True
                        CloseFileStream(fs)
                    Else
                        ' A file that can't be read fails the archive, as a missing one does.
                        bOK = False
                        bFoundError = True
                        Exit For
                    End If
                    zipStream.CloseEntry()
                Else
                    bOK = False
                    bFoundError = True
                    Exit For
                End If
            Next
            ' Because of IsStreamOwner, closing the zip stream also closes fsOut, so the later
            ' CloseFileStream acts on a stream that is already closed.
            zipStream.IsStreamOwner = True
            CloseZipOutputStream(zipStream)
            CloseFileStream(fsOut)
        End If
        ' Any failure removes the partial archive. With an empty arrFiles, the empty archive stays
        ' on disk and the method still returns False.
        If bFoundError Then
            cUtilities.DeleteFile(outPathname)
        End If
        Return bOK
    End Function
    ''' <summary>
    ''' Joins folder and file with one backslash, added only when missing, so "C:\out" and "a.txt"
    ''' give "C:\out\a.txt". An empty folder returns the file name unchanged.
    ''' </summary>
    Private Function FullFile(ByVal szFolder As String, ByVal szFile As String) As String
        Dim szRet As String = szFolder
        If szRet.Length > 0 Then
            If Not szRet.EndsWith("\") Then
                szRet = szRet & "\"
            End If
        End If
        szRet = szRet & szFile
        Return szRet
    End Function
    ''' <summary>
    ''' Both paths are made absolute and given a trailing separator, so base "C:\out\" matches
    ''' "C:\out\sub\a.txt" but not "C:\outside\a.txt". A name such as "..\x.txt" resolves above the
    ''' base and gives False.
    ''' </summary>
    Private Function IsInsideFolder(ByVal szFolder As String, ByVal szPath As String) As Boolean
        Try
            Dim szSep As String = Path.DirectorySeparatorChar.ToString()
            ' An empty folder stands for the current directory.
            Dim szBase As String = Path.GetFullPath(If(String.IsNullOrEmpty(szFolder), ".", szFolder))
            If Not szBase.EndsWith(szSep) Then
                szBase = szBase & szSep
            End If
            Dim szFull As String = Path.GetFullPath(szPath)
            If Not szFull.EndsWith(szSep) Then
                szFull = szFull & szSep
            End If
            ' The comparison ignores case, and any path error, such as invalid characters, counts
            ' as outside.
            Return szFull.StartsWith(szBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function
    Private m_szPassword As String
    ''' <summary>
    ''' Used only by ExtractArchive; CreateZIP takes its password as a parameter instead. A Nothing
    ''' value reads back as an empty string.
    ''' </summary>
    Public Property Password() As String
        Get
            If m_szPassword Is Nothing Then
                Return String.Empty
            Else
                Return m_szPassword
            End If
        End Get
        Set(ByVal value As String)
            m_szPassword = value
        End Set
    End Property
    ''' <summary>
    ''' m_arrFiles lists the full path of each file written, in archive order, with forward slashes
    ''' turned into backslashes.
    ''' </summary>
    Public Class cExtractArchiveResult
        Public m_bError As Boolean
        Public m_szError As String
        Public m_arrFiles As New ArrayList
    End Class
    ''' <summary>
    ''' Extracts the entries under ExtractDir and stops at the first read or write failure. The
    ''' result carries the last error message and the files already written.
    ''' </summary>
    Public Function ExtractArchive(ByVal zipFilename As String, ByVal ExtractDir As String) As cExtractArchiveResult
        Dim objMyZipInputStream As ZipInputStream = Nothing
        Dim fsOut As FileStream = Nothing
        Dim objMyZipEntry As ZipEntry = Nothing
        Dim objRet As New cExtractArchiveResult
        objRet.m_szError = String.Empty
        Try
            ' The FileStream opened here is handed to the ZipInputStream, which is closed at the
            ' end through CloseZipInputStream.
            objMyZipInputStream = New ZipInputStream(New FileStream(zipFilename, FileMode.Open, FileAccess.Read))
        Catch ex As Exception
            objRet.m_szError = "Failed To Create ZipInputStream: " & ex.Message
            objRet.m_bError = True
        End Try
        If objMyZipInputStream IsNot Nothing Then
            ' An empty password leaves the stream's password unset.
            If Me.Password.Length > 0 Then
                objMyZipInputStream.Password = Password
            End If
            Try
                objMyZipEntry = objMyZipInputStream.GetNextEntry
            Catch ex As Exception
                objRet.m_szError = "Failed To Get MyZipEntry: " & ex.Message
                objRet.m_bError = True
            End Try
            ' If the first GetNextEntry fails, the error is cleared and one more call is made;
            ' only a second failure stops extraction.
            If objRet.m_bError Then
                objRet.m_bError = False
                objRet.m_szError = String.Empty
                Try
                    objMyZipEntry = objMyZipInputStream.GetNextEntry
                Catch ex As Exception
                    objRet.m_szError = "Failed To Get MyZipEntry: " & ex.Message
                    objRet.m_bError = True
                End Try
            End If
            If objRet.m_bError = False Then
                Try
                    Directory.CreateDirectory(ExtractDir)
                Catch ex As Exception
                    objRet.m_szError = "Failed To Create Folder: " & ExtractDir & " Error: " & ex.Message
                    objRet.m_bError = True
                End Try
                If objRet.m_bError = False Then
                    While Not (objMyZipEntry Is Nothing)
                        ' An entry whose name would resolve outside ExtractDir is skipped and sets
                        ' the error flag. The loop still goes on to later entries, so the flag
                        ' stays set and a later error may replace this message.
                        If Not IsInsideFolder(ExtractDir, FullFile(ExtractDir, objMyZipEntry.Name)) Then
                            objRet.m_szError = "Invalid Entry Name: " & objMyZipEntry.Name
                            objRet.m_bError = True
                        ElseIf objMyZipEntry.IsDirectory Then
                            Try
                                Directory.CreateDirectory(FullFile(ExtractDir, objMyZipEntry.Name))
                            Catch ex As Exception
                                objRet.m_szError = "Failed To Create Folder: " & FullFile(ExtractDir, objMyZipEntry.Name) & " Error: " & ex.Message
                                objRet.m_bError = True
                            End Try
                        Else
                            Try
                                ' Parent folders are created for files listed before their
                                ' directory entry. A failure here is recorded, but the file is
                                ' still attempted.
                                If Not Directory.Exists(FullFile(ExtractDir, Path.GetDirectoryName(objMyZipEntry.Name))) Then
                                    Directory.CreateDirectory(FullFile(ExtractDir, Path.GetDirectoryName(objMyZipEntry.Name)))
                                End If
                            Catch ex As Exception
                                objRet.m_szError = "Failed To Create/Access Folder: " & FullFile(ExtractDir, Path.GetDirectoryName(objMyZipEntry.Name)) & " Error: " & ex.Message
                                objRet.m_bError = True
                            End Try
                            Try
                                fsOut = New FileStream(FullFile(ExtractDir, objMyZipEntry.Name), FileMode.Create, FileAccess.Write)
                            Catch ex As Exception
                                objRet.m_szError = "Failed To Create File: " & FullFile(ExtractDir, objMyZipEntry.Name) & " Error: " & ex.Message
                                objRet.m_bError = True
                                fsOut = Nothing
                            End Try
                            If Not (fsOut Is Nothing) Then
                                Dim iBytesRead As Integer
                                ' The buffer is 4097 bytes, but each read asks for at most 4096.
                                Dim pZipBuffer(4096) As Byte
                                Try
                                    iBytesRead = objMyZipInputStream.Read(pZipBuffer, 0, 4096)
                                Catch ex As Exception
                                    iBytesRead = 0
                                    objRet.m_szError = ex.Message
                                    objRet.m_bError = True
                                End Try
                                Try
                                    Do While iBytesRead > 0
                                        fsOut.Write(pZipBuffer, 0, iBytesRead)
                                        iBytesRead = objMyZipInputStream.Read(pZipBuffer, 0, 4096)
                                    Loop
                                Catch ex As Exception
                                    objRet.m_szError = ex.Message
                                    objRet.m_bError = True
                                End Try
                                CloseFileStream(fsOut)
                                ' A read or write failure ends extraction after the partial file
                                ' is closed, and that file is not added to m_arrFiles.
                                If objRet.m_bError Then
                                    Exit While
                                End If
                                Dim szFilename As String = objMyZipEntry.Name
                                szFilename = szFilename.Replace("/", "\")
                                objRet.m_arrFiles.Add(FullFile(ExtractDir, szFilename))
                            End If
                        End If
                        ' A failing GetNextEntry ends the loop by setting the entry to Nothing.
                        Try
                            objMyZipEntry = objMyZipInputStream.GetNextEntry
                        Catch ex As Exception
                            objMyZipEntry = Nothing
                            objRet.m_szError = "Failed To Get MyZipEntry: " & ex.Message
                            objRet.m_bError = True
                        End Try
                    End While
                End If
            End If
            CloseZipInputStream(objMyZipInputStream)
            ' The ByRef close inside the loop already set fsOut to Nothing, so this call does
            ' nothing in that case.
            CloseFileStream(fsOut)
        End If
        Return objRet
    End Function


    ''' <summary>
    ''' Each Close helper swallows errors from Close and Dispose so cleanup never throws. It also
    ''' sets the caller's variable to Nothing through ByRef, so a second call does nothing.
    ''' </summary>
    Private Sub CloseFileStream(ByRef objStream As FileStream)
        If Not (objStream Is Nothing) Then
            Try
                objStream.Close()
            Catch ex As Exception
            End Try
            Try
                objStream.Dispose()
            Catch ex As Exception
            End Try
            objStream = Nothing
        End If
    End Sub
    Private Sub CloseZipOutputStream(ByRef objStream As ZipOutputStream)
        If Not (objStream Is Nothing) Then
            Try
                objStream.Close()
            Catch ex As Exception
            End Try
            Try
                objStream.Dispose()
            Catch ex As Exception
            End Try
            objStream = Nothing
        End If
    End Sub
    Private Sub CloseZipInputStream(ByRef objStream As ZipInputStream)
        If Not (objStream Is Nothing) Then
            Try
                objStream.Close()
            Catch ex As Exception
            End Try
            Try
                objStream.Dispose()
            Catch ex As Exception
            End Try
            objStream = Nothing
        End If
    End Sub
    Private Sub CloseMemoryStream(ByRef objStream As MemoryStream)
        If Not (objStream Is Nothing) Then
            Try
                objStream.Close()
            Catch ex As Exception
            End Try
            Try
                objStream.Dispose()
            Catch ex As Exception
            End Try
            objStream = Nothing
        End If
    End Sub
    ''' <summary>
    ''' m_arrRet stays Nothing when the archive has no file entries, even though m_bError is False.
    ''' </summary>
    Public Class cExtractByteArrayResult
        Public m_bError As Boolean
        Public m_arrRet() As Byte
        Public m_szError As String = String.Empty
    End Class
    ''' <summary>
    ''' Reverses ZipByteArray by decompressing the archive in memory. It returns the bytes of the
    ''' last non-directory entry, since each entry overwrites m_arrRet.
    ''' </summary>
    Public Function ExtractByteArray(ByVal arrCompressedBytes() As Byte) As cExtractByteArrayResult
        Dim objRet As cExtractByteArrayResult = New cExtractByteArrayResult
        Dim objMyZipInputStream As ZipInputStream = Nothing
        Dim msOut As MemoryStream = Nothing
        Dim objMyZipEntry As ZipEntry = Nothing
        Dim pMemoryStreamSource As MemoryStream = Nothing
        Try
            pMemoryStreamSource = New MemoryStream(arrCompressedBytes)
        Catch ex As Exception
            objRet.m_szError = "Failed To Create MemoryStream: " & ex.Message
            objRet.m_bError = True
        End Try

        If pMemoryStreamSource IsNot Nothing Then
            Try
                objMyZipInputStream = New ZipInputStream(pMemoryStreamSource)
            Catch ex As Exception
                objRet.m_szError = "Failed To Create ZipInputStream: " & ex.Message
                objRet.m_bError = True
            End Try
            If Not (objMyZipInputStream Is Nothing) Then
                Try
                    objMyZipEntry = objMyZipInputStream.GetNextEntry
                Catch ex As Exception
                    objRet.m_szError = "Failed To Get MyZipEntry: " & ex.Message
                    objRet.m_bError = True
                End Try
                If objRet.m_bError = False Then
                    While Not (objMyZipEntry Is Nothing)
                        If Not (objMyZipEntry.IsDirectory) Then
                            Try
                                msOut = New MemoryStream()
                            Catch ex As Exception
                                msOut = Nothing
                            End Try
                            If Not msOut Is Nothing Then
                                Dim nSize As Integer
                                Dim pZipBuffer(4096) As Byte
                                ' Exceptions from Read aren't caught here and reach the caller.
                                nSize = objMyZipInputStream.Read(pZipBuffer, 0, pZipBuffer.Length)
                                Do While nSize > 0
                                    msOut.Write(pZipBuffer, 0, nSize)
                                    nSize = objMyZipInputStream.Read(pZipBuffer, 0, pZipBuffer.Length)
                                Loop
                                objRet.m_arrRet = msOut.ToArray()
                                CloseMemoryStream(msOut)
                            End If
                        End If
                        Try
                            objMyZipEntry = objMyZipInputStream.GetNextEntry
                        Catch ex As Exception
                            ' An error reading the next entry just ends the loop; bytes already
                            ' taken are kept and no error is reported.
                            objMyZipEntry = Nothing
                        End Try
                    End While
                End If
                CloseZipInputStream(objMyZipInputStream)
                CloseMemoryStream(msOut)
            End If
            CloseMemoryStream(pMemoryStreamSource)
        End If
        Return objRet
    End Function

End Class
