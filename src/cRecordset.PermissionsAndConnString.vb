Partial Public Class cRecordset

    Private Sub SetPermissions()
        Select Case m_eDatabase
            Case eDatabase.eLocalDB

                If WindowsUser.Length > 0 Then

                    Dim cnn As SqlClient.SqlConnection = OpenFullSqlConnection(False)
                    If (cnn Is Nothing = False) AndAlso (cnn.State = ConnectionState.Open) Then
                        Dim cmdCreate As New SqlClient.SqlCommand()
                        cmdCreate.CommandTimeout = 30
                        cmdCreate.CommandType = CommandType.Text
                        cmdCreate.Connection = cnn

                        'Create login
                        cmdCreate.CommandText = ("CREATE LOGIN [" & WindowsUser.Replace("]", "]]") & "] FROM WINDOWS")

                        Try
                            m_Error.Description = String.Empty
                            cmdCreate.ExecuteNonQuery()
                        Catch ex As System.InvalidOperationException
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        Catch ex As SqlClient.SqlException
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        Catch ex As System.Exception
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        End Try

                        'grant login
                        cmdCreate.CommandText = ("EXEC SP_GRANTLOGIN '" & WindowsUser.Replace("'", "''") & "'")

                        Try
                            m_Error.Description = String.Empty
                            cmdCreate.ExecuteNonQuery()
                        Catch ex As System.InvalidOperationException
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        Catch ex As SqlClient.SqlException
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        Catch ex As System.Exception
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        End Try

                        'add sysadmin role
                        cmdCreate.CommandText = ("SP_ADDSRVROLEMEMBER '" & WindowsUser.Replace("'", "''") & "' , 'sysadmin'")

                        Try
                            m_Error.Description = String.Empty
                            cmdCreate.ExecuteNonQuery()
                        Catch ex As System.InvalidOperationException
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        Catch ex As SqlClient.SqlException
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        Catch ex As System.Exception
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        End Try

                        DisposeSQLCommand(cmdCreate)

                        If (cnn Is Nothing = False) Then
                            cnn.Dispose()
                            cnn = Nothing
                        End If

                    End If

                End If

            Case eDatabase.eSQLServerFull

                If WindowsUser.Length > 0 Then

                    Dim cnn As SqlClient.SqlConnection = OpenFullSqlConnection(False)
                    If (cnn Is Nothing = False) AndAlso (cnn.State = ConnectionState.Open) Then
                        Dim cmdCreate As New SqlClient.SqlCommand()
                        cmdCreate.CommandTimeout = 30
                        cmdCreate.CommandType = CommandType.Text
                        cmdCreate.Connection = cnn

                        'Create login
                        cmdCreate.CommandText = ("CREATE LOGIN [" & WindowsUser.Replace("]", "]]") & "] FROM WINDOWS")

                        Try
                            m_Error.Description = String.Empty
                            cmdCreate.ExecuteNonQuery()
                        Catch ex As System.InvalidOperationException
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        Catch ex As SqlClient.SqlException
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        Catch ex As System.Exception
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        End Try

                        'grant login
                        cmdCreate.CommandText = ("EXEC SP_GRANTLOGIN '" & WindowsUser.Replace("'", "''") & "'")

                        Try
                            m_Error.Description = String.Empty
                            cmdCreate.ExecuteNonQuery()
                        Catch ex As System.InvalidOperationException
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        Catch ex As SqlClient.SqlException
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        Catch ex As System.Exception
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        End Try

                        'add sysadmin role
                        cmdCreate.CommandText = ("SP_ADDSRVROLEMEMBER '" & WindowsUser.Replace("'", "''") & "' , 'sysadmin'")

                        Try
                            m_Error.Description = String.Empty
                            cmdCreate.ExecuteNonQuery()
                        Catch ex As System.InvalidOperationException
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        Catch ex As SqlClient.SqlException
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        Catch ex As System.Exception
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        End Try

                        DisposeSQLCommand(cmdCreate)

                        If (cnn Is Nothing = False) Then
                            cnn.Dispose()
                            cnn = Nothing
                        End If
                    End If
                End If
        End Select
    End Sub

    Private ReadOnly Property WindowsUser() As String
        Get
            Dim szWindowsUser As String = String.Empty

            Try
                szWindowsUser &= System.Environment.UserDomainName
            Catch ex As Exception
                szWindowsUser = String.Empty
            End Try

            Try
                If (szWindowsUser.Length > 0) Then
                    szWindowsUser &= "\"
                End If
                szWindowsUser &= System.Environment.UserName
            Catch ex As Exception
                szWindowsUser = String.Empty
            End Try

            Return szWindowsUser
        End Get
    End Property

    Public Function ConstructConnStr(szServerName As String, szUser As String, szPass As String, bTrusted As Boolean, bWantDataBase As Boolean, szDatabase As String) As String
        Dim szConnection As String = String.Empty
        If (szServerName Is Nothing = True) Then
            szServerName = String.Empty
        End If
        If (szServerName.Length = 0) Then
            szServerName = ServerName
        End If
        Dim szTrust As String = "Yes"
        If (bTrusted = False) Then
            szTrust = "No"
        End If

        szConnection = "Server=" & szServerName
        If (bWantDataBase) Then
            szConnection &= ";Database=" & szDatabase
        End If
        szConnection &= ";Trusted_Connection=" & szTrust
        szConnection &= ";MultipleActiveResultSets=" & "True;TrustServerCertificate=True;"
        If (szUser.Length > 0) Then
            szConnection &= ";User=" & QuoteConnValue(szUser)
        End If
        If ((szUser.Length > 0) AndAlso (szPass.Length > 0)) Then
            szConnection &= ";Pwd=" & QuoteConnValue(szPass)
        End If

        If (String.IsNullOrEmpty(szUser)) AndAlso (String.IsNullOrEmpty(szPass)) Then
            szConnection &= ";Integrated Security=True"
        End If

        Return szConnection
    End Function

    Public Function CheckConnection(szServerName As String, szUser As String, szPass As String, bTrusted As Boolean, bWantDataBase As Boolean, szDatabase As String) As Boolean
        Dim bReturn As Boolean = False

        Dim szConnection As String = String.Empty
        If (szServerName Is Nothing = True) Then
            szServerName = String.Empty
        End If
        If (szServerName.Length = 0) Then
            szServerName = ServerName
        End If
        Dim szTrust As String = "Yes"
        If (bTrusted = False) Then
            szTrust = "No"
        End If

        szConnection = "Server=" & szServerName
        If (bWantDataBase) Then
            szConnection &= ";Database=" & szDatabase
        End If
        szConnection &= ";Trusted_Connection=" & szTrust
        szConnection &= ";MultipleActiveResultSets=" & "True;TrustServerCertificate=True;"
        If (szUser.Length > 0) Then
            szConnection &= ";User=" & QuoteConnValue(szUser)
        End If
        If ((szUser.Length > 0) AndAlso (szPass.Length > 0)) Then
            szConnection &= ";Pwd=" & QuoteConnValue(szPass)
        End If

        If (String.IsNullOrEmpty(szUser)) AndAlso (String.IsNullOrEmpty(szPass)) Then
            szConnection &= ";Integrated Security=True"
        End If

        Dim cnTest As New SqlClient.SqlConnection(szConnection)

        Try
            cnTest.Open()
        Catch ex As Exception

        End Try

        If (cnTest.State = ConnectionState.Open) Then
            bReturn = True
        End If

        CloseSQLConnection(cnTest)

        Return bReturn
    End Function

    Private Function QuoteConnValue(szValue As String) As String
        Return """" & szValue.Replace("""", """""") & """"
    End Function

End Class
