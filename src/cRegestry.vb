' Reads and writes values under HKEY_LOCAL_MACHINE through independent methods that share no
' state. Each method opens the named subkey itself, swallows any exception, closes the key if it
' was opened and falls back to a default result. Readers open the key read-only and writers open
' it writable. A key that does not exist is never created, so a write to a missing key does
' nothing.
Imports Microsoft.Win32

Public Class cRegestry

#Region "Read Registry"
    ''' <summary>
    ''' Returns the names of the immediate subkeys of szKey; a missing or unreadable key gives an
    ''' empty list rather than Nothing, so callers can loop over the result directly.
    ''' </summary>
    Public Function GetLocalMachineKeys(szKey As String) As ArrayList
        Dim Keys() As String = Nothing
        Dim SubKey As RegistryKey = Nothing
        Dim arrList As ArrayList = New ArrayList

        Try
            SubKey = Registry.LocalMachine.OpenSubKey(szKey)
        Catch ex As Exception
            SubKey = Nothing
        End Try

        If SubKey IsNot Nothing Then
            Try
                Keys = SubKey.GetSubKeyNames()
            Catch ex As Exception
                Keys = Nothing
            End Try

            If Keys IsNot Nothing Then
                For Each key As String In Keys
                    arrList.Add(key)
                Next
            End If

            SubKey.Close()
        End If

        Return arrList
    End Function

    Public Function GetLocalMachineStringVal(szKey As String, szVal As String) As String
        Dim szString As String = String.Empty
        Dim SubKey As RegistryKey = Nothing

        Try
            SubKey = Registry.LocalMachine.OpenSubKey(szKey)
        Catch ex As Exception
            SubKey = Nothing
        End Try

        If SubKey IsNot Nothing Then

            Try
                ' GetValue returns Nothing for an absent value name, which the check below turns
                ' into an empty string; other value kinds go through an implicit conversion, and
                ' one that throws leaves the empty string.
                szString = SubKey.GetValue(szVal)
            Catch ex As Exception
            End Try

            SubKey.Close()
        End If

        If szString Is Nothing Then
            Return String.Empty
        Else
            Return szString
        End If
    End Function
#End Region

#Region "Write Registry"
    Public Sub SetLocalMachineIntVal(ByVal szKey As String, ByVal szKeyName As String, ByVal iVal As Integer)
        Dim SubKey As RegistryKey = Nothing

        Try
            SubKey = Registry.LocalMachine.OpenSubKey(szKey, True)
        Catch ex As Exception
            SubKey = Nothing
        End Try

        If SubKey IsNot Nothing Then
            Try
                SubKey.SetValue(szKeyName, iVal, RegistryValueKind.DWord)
            Catch ex As Exception
            End Try

            SubKey.Close()
        End If
    End Sub

    Public Sub SetLocalMachineStringVal(ByVal szKey As String, ByVal szKeyName As String, ByVal szVal As String)
        Dim SubKey As RegistryKey = Nothing

        Try
            SubKey = Registry.LocalMachine.OpenSubKey(szKey, True)
        Catch ex As Exception
            SubKey = Nothing
        End Try

        If SubKey IsNot Nothing Then
            Try
                SubKey.SetValue(szKeyName, szVal, RegistryValueKind.String)
            Catch ex As Exception
            End Try

            SubKey.Close()
        End If
    End Sub

    ''' <summary>
    ''' -1 comes back only when the key cannot be opened or the conversion below throws; an absent
    ''' value name makes GetValue return Nothing, which converts to 0.
    ''' </summary>
    Public Function GetLocalMachineIntVal(szKey As String, szVal As String) As Integer
        Dim iNumber As Integer = -1
        Dim SubKey As RegistryKey = Nothing

        Try
            SubKey = Registry.LocalMachine.OpenSubKey(szKey)
        Catch ex As Exception
            SubKey = Nothing
        End Try

        If SubKey IsNot Nothing Then

            Try
                iNumber = SubKey.GetValue(szVal)
            Catch ex As Exception
            End Try

            SubKey.Close()
        End If

        Return iNumber
    End Function
#End Region

End Class
