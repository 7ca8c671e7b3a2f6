''' <summary>
''' Sends one HTTP request through System.Net and returns the reply text. Transport failures and
''' non-success status codes come back as eError with the reason in m_szError; nothing throws to
''' the caller.
''' </summary>
Public Class cHttpReq

    ''' <summary>
    ''' The result of one request. m_szData holds the reply body when the request succeeded.
    ''' </summary>
    Public Class cWebRequestResult
        Public Enum eNumErrorCodes
            eNone = 0
            eError = 1
        End Enum

        Public m_eErrorCode As eNumErrorCodes = eNumErrorCodes.eNone
        Public m_szData As String = String.Empty
        Public m_szError As String = String.Empty
    End Class

    ''' <summary>
    ''' How long a request may take, connecting and reading together.
    ''' </summary>
    Public TimeOutSeconds As Integer = 100

    Private m_szUserName As String
    Private m_szPassword As String

    ''' <summary>
    ''' An empty user name sends the request without credentials.
    ''' </summary>
    Public Sub New(ByVal szUserName As String, ByVal szPassword As String)
        m_szUserName = szUserName
        m_szPassword = szPassword
    End Sub

    ''' <summary>
    ''' POSTs szPostData as UTF-8 to szURL. objHeaders may be Nothing. An empty content type sends
    ''' "application/x-www-form-urlencoded", and an empty szAccept sends no Accept header.
    ''' </summary>
    Public Function DoPostRequest(ByVal szURL As String, ByVal objHeaders As cErrorSending.cHeaderInfo, ByVal szPostData As String,
                                  ByVal szContentType As String, ByVal szAccept As String) As cWebRequestResult
        Dim objResult As New cWebRequestResult
        Dim objResponse As System.Net.HttpWebResponse = Nothing

        Try
            Dim objReq As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(szURL), System.Net.HttpWebRequest)
            objReq.Method = "POST"
            objReq.Timeout = TimeOutSeconds * 1000
            objReq.ReadWriteTimeout = TimeOutSeconds * 1000
            If szContentType Is Nothing OrElse szContentType.Length = 0 Then
                objReq.ContentType = "application/x-www-form-urlencoded"
            Else
                objReq.ContentType = szContentType
            End If
            If szAccept IsNot Nothing AndAlso szAccept.Length > 0 Then
                objReq.Accept = szAccept
            End If
            If m_szUserName IsNot Nothing AndAlso m_szUserName.Length > 0 Then
                objReq.Credentials = New System.Net.NetworkCredential(m_szUserName, m_szPassword)
            End If
            If objHeaders IsNot Nothing Then
                objHeaders.InitHeaders(objReq)
            End If

            If szPostData Is Nothing Then szPostData = String.Empty
            Dim arrData As Byte() = System.Text.Encoding.UTF8.GetBytes(szPostData)
            objReq.ContentLength = arrData.Length
            Using objStream As System.IO.Stream = objReq.GetRequestStream()
                objStream.Write(arrData, 0, arrData.Length)
            End Using

            objResponse = CType(objReq.GetResponse(), System.Net.HttpWebResponse)
            Using objReader As New System.IO.StreamReader(objResponse.GetResponseStream(), System.Text.Encoding.UTF8)
                objResult.m_szData = objReader.ReadToEnd()
            End Using
        Catch ex As Exception
            objResult.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eError
            objResult.m_szError = ex.Message
        Finally
            If objResponse IsNot Nothing Then
                objResponse.Close()
            End If
        End Try

        Return objResult
    End Function

End Class
