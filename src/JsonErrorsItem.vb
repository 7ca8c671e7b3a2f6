''' <summary>
''' Holds one error entry (a line key, an error type forced to upper case, and the message) and
''' renders it as a JSON object through cUtilities.AddJSONField, ending each field line and the
''' closing brace with the caller's line separator.
''' </summary>
Public Class JsonErrorsItem

    Public m_szLineKey As String = ""
    Public m_szErrorType As String = ""
    Public m_szError As String = ""

#Region "Json functions"
    Public Sub New(ByVal szLineKey As String, ByVal szErrorType As String, ByVal szError As String)
        m_szLineKey = szLineKey
        m_szErrorType = szErrorType.ToUpper
        m_szError = szError
    End Sub

    Public Function Json(ByVal szLF As String) As String
        Dim sz As String = String.Empty

        sz &= "{" & szLF
        sz &= cUtilities.AddJSONField("linekey", m_szLineKey, True, True) & szLF
        sz &= cUtilities.AddJSONField("errortype", m_szErrorType, True, True) & szLF
        sz &= cUtilities.AddJSONField("error", m_szError, True, False) & szLF
        sz &= "}" & szLF

        Return sz

    End Function


#End Region

End Class
