''' <summary>
''' Keeps one timestamp in LastActive.txt under the given path as
''' "day:month:year:hour:minute:second". The constructor parses the file when it exists. When the
''' file is missing, or holds a year of 1900 or earlier, it writes the current time back.
''' SetLastActive replaces the file's contents and the in-memory value together.
''' </summary>
Public Class cLastActive
  ' global object to store and retrieve the date that the MCM was last run.

  Private m_dtLastActiveDate As Date
  Private m_szAppPath As String
  Private m_szFileName As String

  Public Sub New(ByVal szAppPath As String)
    m_szAppPath = szAppPath

    ' The path is joined directly, so szAppPath must already end with a separator.
    m_szFileName = m_szAppPath & "LastActive.txt"
    m_dtLastActiveDate = Date.Now

    If cUtilities.FileExists(m_szFileName) = True Then
      Dim arrFields() As String = cUtilities.ReadFile(m_szFileName).Split(CChar(":"))
      Dim iDay As Integer, iMonth As Integer, iYear As Integer, iHour As Integer, iMinute As Integer, iSecond As Integer

      ' Missing trailing fields stay 0, and any fields beyond the sixth are ignored.
      For i As Integer = 0 To arrFields.Length - 1
        Select Case i
          Case 0 : iDay = cUtilities.StringToInt(arrFields(i))
          Case 1 : iMonth = cUtilities.StringToInt(arrFields(i))
          Case 2 : iYear = cUtilities.StringToInt(arrFields(i))
          Case 3 : iHour = cUtilities.StringToInt(arrFields(i))
          Case 4 : iMinute = cUtilities.StringToInt(arrFields(i))
          Case 5 : iSecond = cUtilities.StringToInt(arrFields(i))
        End Select
      Next

      m_dtLastActiveDate = cUtilities.MakeDate(iDay, iMonth, iYear, iHour, iMinute, iSecond)
      ' Treats a year of 1900 or earlier as unreadable data and replaces it with now.
      If m_dtLastActiveDate.Year <= 1900 Then
        SetLastActive(Date.Now)
      End If
    Else
      SetLastActive(Date.Now)
    End If
  End Sub

  Public Sub SetLastActive(ByVal dtDate As Date)
    m_dtLastActiveDate = dtDate
    If cUtilities.FileExists(m_szFileName) = True Then
      cUtilities.DeleteFile(m_szFileName)
    End If

    ' Writes the numbers without padding, in the same order the constructor reads them back, for
    ' example "5:3:2024:9:7:0".
    Dim szTemp As String = dtDate.Day & ":" & dtDate.Month & ":" & dtDate.Year & ":" & dtDate.Hour & ":" & dtDate.Minute & ":" & dtDate.Second
    cUtilities.WriteToFile(m_szFileName, szTemp, False)
  End Sub

  Public ReadOnly Property LastActive() As Date
    Get
      Return m_dtLastActiveDate
    End Get
  End Property
End Class
