' Keeps a user name and password in static fields and stores them in Config.txt under the
' application path, one NAME<Chr(2)>VALUE pair per line. LoadSettings must run first because it
' records the path that SaveSettings writes to. File access goes through cUtilities open and close
' helpers.
Imports System.IO

Public Class cLocalFileSettings

    Private Const FILE_NAME As String = "Config.txt"
    ''' <summary>
    ''' Chr(2) is a control character, so values can contain ordinary punctuation. A value that
    ''' itself contains Chr(2) splits into more than two parts, and LoadSettings ignores that line.
    ''' </summary>
    Private Const SEPARATOR As String = Chr(2)

    ''' <summary>
    ''' Joined to FILE_NAME with no separator, so it must end in a path separator. For example,
    ''' "C:\App\" gives "C:\App\Config.txt".
    ''' </summary>
    Private Shared m_szAppPath As String = String.Empty

    Private Shared m_szUserName As String = String.Empty
    Private Shared m_szPassword As String = String.Empty


    Public Shared Property UserName() As String
        Get
            Return (m_szUserName)
        End Get
        Set(ByVal value As String)
            m_szUserName = value
        End Set
    End Property

    Public Shared Property Password() As String
        Get
            Return (m_szPassword)
        End Get
        Set(ByVal value As String)
            m_szPassword = value
        End Set
    End Property

    Public Shared Sub LoadSettings(ByVal szAppPath As String)
        Dim reader As StreamReader = Nothing
        Dim szTmp As String = Nothing

        m_szAppPath = szAppPath
        ' If the file is missing, the current property values stay as they are.
        If (System.IO.File.Exists(m_szAppPath + FILE_NAME) = True) Then
            reader = cUtilities.OpenFileStreamReader(m_szAppPath + FILE_NAME)
            If (reader IsNot Nothing) Then

                szTmp = New String("")
                Do
                    szTmp = reader.ReadLine()

                    If (szTmp IsNot Nothing) Then
                        Dim words As String() = Split(szTmp, SEPARATOR)

                        ' Lines that split into anything other than exactly a name and a value are
                        ' skipped.
                        If (words.Length = 2) Then
                            Dim szName As String = words(0)
                            Dim szValue As String = words(1)

                            ' Names match without regard to case and unknown names are ignored. If
                            ' a name appears twice, the later line wins.
                            Select Case szName.ToUpper()
                                Case "USERNAME"
                                    m_szUserName = szValue
                                Case "PASSWORD"
                                    m_szPassword = szValue
                            End Select
                        End If
                    End If
                Loop While Not szTmp Is Nothing

                cUtilities.CloseStreamReader(reader)
            End If
        End If
    End Sub

    Public Shared Function SaveSettings() As Boolean
        Dim bRet As Boolean = False
        Dim writer As StreamWriter = Nothing

        writer = cUtilities.OpenStreamWriter(m_szAppPath + FILE_NAME, False, False)
        If (writer IsNot Nothing) Then
            ' Both keys are written every time, in the format LoadSettings parses.
            writer.WriteLine("USERNAME" + SEPARATOR + m_szUserName)
            writer.WriteLine("PASSWORD" + SEPARATOR + m_szPassword)


            cUtilities.CloseStreamWriter(writer)
            bRet = True
        Else
            bRet = False
        End If
        Return (bRet)
    End Function
End Class
