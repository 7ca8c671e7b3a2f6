' Sends an error report to a remote web service as one POST body of NAME:value fields, each ended
' by Chr(4), optionally carrying a file hex-encoded into the same body. SendError builds the
' fields and may zip the file into a sibling .ZIP first. It then reads the file, encodes it with
' ByteArrayToString, posts through cHttpReq and reads the XML reply for an error flag, a message
' and a replacement destination address. The nested header classes gather name/value pairs that
' can be copied onto an HttpWebRequest, but SendError does not use them. Exceptions are caught
' throughout, so callers only ever see the result object.
Imports System.Net
Imports System.IO
Imports System.Threading
Imports System.Text
Imports EposDatabase.cHttpReq

Public Class cErrorSending

    ''' <summary>
    ''' Holds one header pair; both properties turn Nothing into an empty string, so InitHeaders
    ''' never passes Nothing as a name or value.
    ''' </summary>
    Private Class cHeaderInfoRec
        Private m_szName As String
        Private m_szVal As String

        Public ReadOnly Property HeaderValue() As String
            Get
                If (m_szVal Is Nothing) Then
                    Return String.Empty
                Else
                    Return m_szVal
                End If
            End Get
        End Property


        Public ReadOnly Property HeaderName() As String
            Get
                If (m_szName Is Nothing) Then
                    Return String.Empty
                Else
                    Return m_szName
                End If
            End Get
        End Property

        Public Sub New(ByVal szName As String, ByVal szVal As String)
            m_szName = szName
            m_szVal = szVal
        End Sub
    End Class

    ''' <summary>
    ''' Keeps header pairs in the order they were added; duplicate names are kept and each one is
    ''' added in turn.
    ''' </summary>
    Public Class cHeaderInfo
        Public m_arrHeaders As ArrayList

        Public Sub New()
            m_arrHeaders = New ArrayList
        End Sub

        Public Sub AddHeader(ByVal szName As String, ByVal szVal As String)
            m_arrHeaders.Add(New cHeaderInfoRec(szName, szVal))
        End Sub

        ''' <summary>
        ''' Does nothing for a Nothing request; a pair that Headers.Add rejects is dropped by the
        ''' empty Catch, so the remaining pairs are still applied.
        ''' </summary>
        Public Sub InitHeaders(ByRef objReq As HttpWebRequest)
            If (objReq Is Nothing = False) Then
                If (m_arrHeaders.Count > 0) Then
                    Dim objInfo As cHeaderInfoRec
                    For Each objInfo In m_arrHeaders
                        If (objInfo Is Nothing = False) Then
                            Try
                                objReq.Headers.Add(objInfo.HeaderName, objInfo.HeaderValue)
                            Catch ex As Exception
                            End Try
                        End If
                    Next
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' m_bError is set only when the transfer or the service reports an error; m_szError starts as
    ''' an empty string, so callers can read it without a null check.
    ''' </summary>
    Public Class cSendErrorResult
        Public m_bError As Boolean
        Public m_szError As String
        Public Sub New()
            m_szError = ""
        End Sub
    End Class

    ''' <summary>
    ''' szToAddress is ByRef: it is replaced whenever the service reply has a non-empty m_szTo.
    ''' </summary>
    Public Shared Function SendError(ByVal szCompanyCode As String, ByVal szLocationCode As String, ByVal iTerminalNo As Integer, ByVal lLicenseNo As Long, ByVal szSubject As String, ByVal szBody As String, ByVal szImageFileName As String, ByVal szVersion As String, ByRef szToAddress As String, ByVal bCompressAttachments As Boolean) As cSendErrorResult
        Dim objRes As New cSendErrorResult
        Try
            If szSubject Is Nothing Then szSubject = String.Empty
            If szBody Is Nothing Then szBody = String.Empty

            'Build data to post...
            Dim szPostData As String
            szPostData = String.Empty

            ' A new GUID on each call gives each report its own key; values go into the body as
            ' they are, with Chr(4) as the only field separator.
            szPostData &= "KEY:" & Guid.NewGuid.ToString & Chr(4)
            szPostData &= "APP:" & "PosLink" & Chr(4)
            szPostData &= "COMPANY:" & szCompanyCode & Chr(4)
            szPostData &= "LOCATION:" & szLocationCode & Chr(4)
            szPostData &= "TERMINAL:" & iTerminalNo.ToString & Chr(4)
            szPostData &= "LIC:" & lLicenseNo.ToString & Chr(4)
            szPostData &= "SUBJECT:" & szSubject & Chr(4)
            szPostData &= "BODY:" & szBody & Chr(4)
            szPostData &= "VERSION:" & szVersion & Chr(4)
            Dim dtNow As DateTime = System.DateTime.Now
            ' Date is day/month/year with two-digit padding, so day 5 of month 3 gives "05/03/"
            ' followed by the four-digit year; time pads the same way.
            szPostData &= "DATE:" & dtNow.Day.ToString.PadLeft(2, "0") & "/" & dtNow.Month.ToString.PadLeft(2, "0") & "/" & dtNow.Year.ToString & Chr(4)
            szPostData &= "TIME:" & dtNow.Hour.ToString.PadLeft(2, "0") & ":" & dtNow.Minute.ToString.PadLeft(2, "0") & ":" & dtNow.Second.ToString.PadLeft(2, "0") & Chr(4)
            szPostData &= "TO:" & szToAddress & Chr(4)

            'Pick up the attachment if it exists...
            Dim byImage() As Byte = Nothing
            Dim szFileName As String = String.Empty
            Dim szAttachment As String = szImageFileName
            Dim bDeleteZip As Boolean
            ' The file is attached only when the path is non-empty and the file exists; otherwise
            ' no FILENAME or IMAGE fields are sent.
            If (szImageFileName Is Nothing = False AndAlso szImageFileName.Length > 0 AndAlso File.Exists(szImageFileName) = True) Then
                If (bCompressAttachments = True) Then
                    'Zip up the attachment...
                    Dim objZipUtil As New cZIPUtilitiy
                    Dim arrZip As New ArrayList
                    Dim szZipFileName As String = String.Empty
                    Dim objZipInfo As New cZIPUtilitiy.cZipAddEntry(szImageFileName, Path.GetFileName(szImageFileName))
                    arrZip.Add(objZipInfo)
                    ' The zip sits beside the source with the same base name, so C:\Logs\shot.png
                    ' gives C:\Logs\shot.ZIP.
                    Dim szZip As String = Path.GetDirectoryName(szImageFileName) & "\" & Path.GetFileNameWithoutExtension(szImageFileName) & ".ZIP"
                    Try
                        ' An existing zip is never overwritten. In that case, or if creation fails
                        ' or throws, the original file is sent uncompressed and bDeleteZip stays
                        ' False.
                        If (File.Exists(szZip) = False AndAlso objZipUtil.CreateZIP(szZip, String.Empty, arrZip) = True) Then
                            szAttachment = szZip
                            bDeleteZip = True
                        End If
                    Catch ex As System.Exception

                    End Try
                End If

                'Load in attachment data...
                szFileName = Path.GetFileName(szAttachment)
                Try
                    'Read the file data...
                    Dim objFs As FileStream = Nothing
                    Try
                        ' FileShare.ReadWrite lets the file be read while another process still
                        ' writes to it; if the open fails, the report goes out with no attachment.
                        objFs = New FileStream(szAttachment, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Catch ex As System.Exception
                        objFs = Nothing
                    End Try
                    If (objFs Is Nothing = False) Then
                        Dim lLen As Integer = objFs.Length
                        ' A zero-length file leaves byImage as Nothing, so no attachment fields
                        ' are added.
                        If (lLen > 0) Then
                            ReDim byImage(lLen - 1)
                            objFs.Read(byImage, 0, byImage.Length)
                        End If
                        CloseFileStream(objFs)
                    End If
                Catch ex As System.Exception
                End Try
            End If
            If (byImage Is Nothing = False) Then
                'Stick in attachment...
                Dim szAttachData As String = ByteArrayToString(byImage)
                szPostData &= "FILENAME:" & szFileName & Chr(4)
                szPostData &= "IMAGE:" & szAttachData & Chr(4)
            End If

            'Post information to cloud
            Dim objHttp As New cHttpReq("", "")
            objHttp.TimeOutSeconds = 30
            Dim objWebResult As cWebRequestResult
            objWebResult = objHttp.DoPostRequest("https://errorservice.example/ErrorService/ErrorService.asmx/RecieveError", Nothing, szPostData, String.Empty, String.Empty)
            ' The reply is parsed only when the transport reports no error.
            If (objWebResult.m_eErrorCode = cHttpReq.cWebRequestResult.eNumErrorCodes.eNone) Then
                'Check for error
                If (cUtilities.GetXMLValue(objWebResult.m_szData, "m_bError").ToLower = "true") Then
                    objWebResult.m_eErrorCode = cHttpReq.cWebRequestResult.eNumErrorCodes.eError
                    objWebResult.m_szError = cUtilities.GetXMLValue(objWebResult.m_szData, "m_szError")
                End If
                'Get to address if overriden..
                Dim szRetTo As String = cUtilities.GetXMLValue(objWebResult.m_szData, "m_szTo")
                If (szRetTo.Length > 0) Then
                    szToAddress = szRetTo
                End If
            End If

            'Delete zip file if required...
            If (bDeleteZip = True) Then
                cUtilities.DeleteFile(szAttachment)
            End If

            'Analyse response
            If (objWebResult.m_eErrorCode = cHttpReq.cWebRequestResult.eNumErrorCodes.eError) Then
                objRes.m_bError = True
            End If
            ' m_szError is copied whether or not there was an error, so it can hold a transport
            ' message.
            objRes.m_szError = objWebResult.m_szError

        Catch ex As System.Exception
            ' Any exception returns objRes as it stood, so m_bError is still False, because it is
            ' only set just before this point.
            Thread.Sleep(0)
        End Try
        Return objRes
    End Function

    ''' <summary>
    ''' Returns an empty string for Nothing or an empty array.
    ''' </summary>
    Private Shared Function ByteArrayToString(ByVal ba() As Byte) As String
        If (ba Is Nothing = False) Then
            If (ba.Length > 0) Then
                Dim hex As StringBuilder = New StringBuilder(ba.Length * 2)
                For Each b As Byte In ba
                    hex.AppendFormat("{0:x2}", b)
                Next
                Return hex.ToString()
            Else
                Return String.Empty
            End If
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' ByRef, so the caller's variable ends up as Nothing; Close and Dispose are guarded
    ''' separately, so a failure in one does not skip the other.
    ''' </summary>
    Private Shared Sub CloseFileStream(ByRef objFs As FileStream)
        If (objFs Is Nothing = False) Then
            Try
                objFs.Close()
            Catch ex As System.Exception
            End Try
            Try
                objFs.Dispose()
            Catch ex As System.Exception
            End Try
            objFs = Nothing
        End If

    End Sub


End Class
