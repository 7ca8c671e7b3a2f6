''' <summary>
''' Mail server settings read from EmailSettings.txt by cUtilities.ReadSettingsFile. m_bRead is
''' True once the file was opened.
''' </summary>
Public Class cMailSettings
    Public m_bRead As Boolean
    Public m_szFrom As String = String.Empty
    Public m_szTo As String = String.Empty
    Public m_szHost As String = String.Empty
    Public m_iPort As Integer
    Public m_szUser As String = String.Empty
    Public m_szPass As String = String.Empty
    Public m_bSSL As Boolean
End Class
