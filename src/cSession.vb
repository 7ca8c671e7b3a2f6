' Stores the current session number as the first line of CurrentSession.txt under the application
' path and caches it in m_iCurrentSession. CurrentSession reloads through ReInit while the cached
' value is below 1. ReInit creates the file holding 1 if it is missing. SetSessionNo replaces the
' file with a new positive number.
Imports System.IO

Public Class cSession

    Private m_szFileName As String = String.Empty
    ''' <summary>
    ''' Zero means not yet loaded. CurrentSession treats any value below 1 as a reason to call
    ''' ReInit.
    ''' </summary>
    Private m_iCurrentSession As Integer = 0


#Region "Constructor"
    ''' <summary>
    ''' New instance class
    ''' </summary>
    Public Sub New(ByVal szAppPath As String)
        MyBase.New()
        m_szFileName = szAppPath + "CurrentSession.txt"
    End Sub
#End Region

    Public Sub ReInit()
        Dim reader As StreamReader
        Dim szTmp As String = Nothing

        If (System.IO.File.Exists(m_szFileName) = True) Then
            reader = cUtilities.OpenFileStreamReader(m_szFileName)
            If (reader IsNot Nothing) Then
                Try
                    ' A read failure is swallowed and leaves the cached number unchanged.
                    szTmp = reader.ReadLine()
                Catch ex As Exception
                End Try
                If (szTmp IsNot Nothing) Then
                    ' If the parsed number is below 1, each later CurrentSession call reads the
                    ' file again.
                    m_iCurrentSession = cUtilities.StringToInt(szTmp)
                End If
                cUtilities.CloseStreamReader(reader)
            End If
        Else
            Dim writer As StreamWriter = cUtilities.OpenStreamWriter(m_szFileName, False, False)

            If (writer IsNot Nothing) Then
                ' The cached value becomes 1 only if the new file could be opened.
                m_iCurrentSession = 1
                writer.WriteLine(m_iCurrentSession)
                cUtilities.CloseStreamWriter(writer)
            End If
        End If
    End Sub

    Public Function SetSessionNo(ByVal iSessionNo As Integer) As Boolean
        Dim bRet As Boolean = False

        ' Zero or negative numbers return False and leave the file untouched.
        If (iSessionNo > 0) Then
            If (cUtilities.FileExists(m_szFileName)) Then
                cUtilities.DeleteFile(m_szFileName)
            End If
            Dim writer As StreamWriter = cUtilities.OpenStreamWriter(m_szFileName, False, False)

            If (writer IsNot Nothing) Then
                ' The cache is updated before the write, so a failed write still changes the
                ' session number in memory while returning False.
                m_iCurrentSession = iSessionNo
                Try
                    writer.WriteLine(m_iCurrentSession)
                    bRet = True
                Catch ex As Exception
                End Try
                cUtilities.CloseStreamWriter(writer)
            End If
        End If
        Return (bRet)
    End Function

    Public Function CurrentSession() As Integer
        If (m_iCurrentSession < 1) Then
            ReInit()
        End If
        Return (m_iCurrentSession)
    End Function

End Class
