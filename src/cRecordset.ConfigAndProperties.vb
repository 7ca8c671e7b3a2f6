Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.Data.Odbc


Partial Public Class cRecordset

    'This is the recordset class You should override in Derived classes and 
    '
    'ALTER AND INCREMENT DATABASE VERSION IN EPOSDATABASE.DLL AssemblyInfo.vb

    'DONT Edit the comments below

    '{FIELDINFO}

    '{INDEXINFO}

    Public ReadOnly Property ConnectionStringForDB(szDataBase As String) As String
        Get

            Dim szConnectionString As String = String.Empty

            Select Case m_eDatabase

                Case cRecordset.eDatabase.eSqlCompact
                    szConnectionString = "Data Source=" & m_szAppPath & "MSSQL\DATA\" & szDataBase & ".sdf"

                Case cRecordset.eDatabase.eLocalDB

                    Dim szTrustConn As String = "Yes"
                    If m_bTrustedDatabase = False Then
                        szTrustConn = "No"
                    End If

                    If ServerName.Length = 0 Then
                        m_szServerName = "(localdb)\MSSQLLocalDB"
                    End If

                    If ServerName.ToLower.StartsWith("(localdb)") = False Then
                        m_szServerName = "(localdb)\MSSQLLocalDB"
                    End If

                    szConnectionString = "Server=" & ServerName
                    szConnectionString &= ";Database=" & szDataBase
                    szConnectionString &= ";Trusted_Connection=" & szTrustConn
                    szConnectionString &= ";MultipleActiveResultSets=True"

                    If m_szUser.Length > 0 Then
                        szConnectionString &= ";User=" & QuoteConnValue(m_szUser)
                    End If

                    If m_szUser.Length > 0 AndAlso m_szPass.Length > 0 Then
                        szConnectionString &= ";Pwd=" & QuoteConnValue(m_szPass)
                    End If

                    If String.IsNullOrEmpty(m_szUser) AndAlso String.IsNullOrEmpty(m_szPass) Then
                        szConnectionString &= ";Integrated Security=True"
                    End If

                Case cRecordset.eDatabase.eSQLServerFull '4.2.5.16
                    Dim szTrustConn As String = "Yes"
                    If m_bTrustedDatabase = False Then
                        szTrustConn = "No"
                    End If

                    szConnectionString = "Server=" & ServerName
                    szConnectionString &= ";Database=" & szDataBase
                    szConnectionString &= ";Trusted_Connection=" & szTrustConn

                    szConnectionString &= ";MultipleActiveResultSets=True;TrustServerCertificate=True;"

                    If m_szUser.Length > 0 Then
                        szConnectionString &= ";User=" & QuoteConnValue(m_szUser)
                    End If

                    If m_szUser.Length > 0 AndAlso m_szPass.Length > 0 Then
                        szConnectionString &= ";Pwd=" & QuoteConnValue(m_szPass)
                    End If

                    If String.IsNullOrEmpty(m_szUser) AndAlso String.IsNullOrEmpty(m_szPass) Then
                        szConnectionString &= ";Integrated Security=True"
                    End If


                Case cRecordset.eDatabase.eAccess
                    szConnectionString = "Driver={Microsoft Access Driver (*.mdb)};Dbq=" & m_szAppPath & szDataBase & ".mdb;Uid=Admin;Pwd=;"


            End Select

            Return szConnectionString
        End Get


    End Property


    Public Sub AddIndex(ByVal lKey As Long, ByVal arrFields As System.Array, Optional ByVal bUnique As Boolean = False)
        Dim szKey As String = lKey.ToString()
        If Me.IndexInfo.Contains(szKey) = False Then
            Dim objIndexRec As New cIndexRec
            objIndexRec.m_lKey = lKey
            objIndexRec.m_arrFields = arrFields
            objIndexRec.m_bUnique = bUnique
            Me.IndexInfo.AddItem(szKey, objIndexRec)
        End If
    End Sub

    Public Function GetIndexFields(ByVal lKey As Integer) As String()
        Dim szKey As String = lKey.ToString()
        If Me.IndexInfo.Contains(szKey) Then
            Try
                Return CType(CType(Me.IndexInfo.Item(szKey), cIndexRec).m_arrFields, String())
            Catch ex As Exception

            End Try
        End If

        Return Nothing

    End Function


#Region "Config Files"



    Public Shared Sub DeleteConfig()
        cUtilities.DeleteFile(m_szAppPath & "dbconfig.txt")

        m_szServerName = "(local)\SQLEXPRESS"
        m_bTrustedDatabase = True
        m_bTrustedServer = True

        m_szUser = String.Empty
        m_szSAPassword = String.Empty
        m_szSAUser = String.Empty
        m_szPass = String.Empty
        m_szDataBaseName = String.Empty
    End Sub


    Public Shared Function LoadConfig() As Boolean

        If m_szAppPath.Length = 0 Then
        End If

        Dim szFileName As String = m_szAppPath & "dbconfig.txt"

        Dim sr As System.IO.StreamReader = Nothing

        m_eDatabase = eDatabase.eSQLServerFull

        If System.IO.File.Exists(m_szAppPath & DatabaseName & ".mdb") Then
            m_eDatabase = eDatabase.eAccess
        End If

        If System.IO.File.Exists(m_szAppPath & "MSSQL\DATA\" & DatabaseName & ".sdf") Then
            m_eDatabase = eDatabase.eSqlCompact
        End If

        If cUtilities.LocalDbInstalled() Then
            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "LocalDbInstalled")
            If cUtilities.FileExists(m_szAppPath & "MSSQL\DATA\" & DatabaseName & "_data.mdf") = False Then
                m_eDatabase = eDatabase.eLocalDB
            End If
        End If


        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Database Type Is: " & m_eDatabase)

        If System.IO.File.Exists(szFileName) = False Then
            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "dbconfig file does not exist: " & szFileName)
            Return True
        End If

        Dim bLoaded As Boolean = False

        Dim bEncrypted As Boolean = False

        SyncLock m_objConfigLock

            sr = cUtilities.OpenFileStreamReader(szFileName)


            If sr IsNot Nothing Then

                Do

                    Dim szLine As String = sr.ReadLine

                    If szLine Is Nothing Then
                        Exit Do
                    End If

                    If szLine.Length = 0 Then

                    Else

                        Dim iPos As Integer = szLine.IndexOf("=")

                        If iPos > -1 Then

                            Dim szParam As String = String.Empty
                            Dim szValue As String = String.Empty

                            szParam = Mid(szLine, 1, iPos)

                            Try
                                szValue = Mid(szLine, iPos + 2)
                            Catch ex As Exception
                                szValue = String.Empty
                            End Try


                            Select Case szParam.ToUpper
                                Case "MAXRETRYS"
                                    m_iMaxRetrys = cUtilities.StringToInt(szValue)
                                Case "SERVER"
                                    m_szServerName = cUtilities.StringtoString(szValue)
                                Case "TRUSTED"
                                    m_bTrustedDatabase = cUtilities.StringToBool(szValue)
                                Case "USER"
                                    m_szUser = cUtilities.StringtoString(szValue)
                                Case "SAPASSWORD"
                                    m_szSAPassword = cUtilities.StringtoString(szValue)
                                Case "SAUSER"
                                    m_szSAUser = cUtilities.StringtoString(szValue)
                                Case "PASS"
                                    m_szPass = cUtilities.StringtoString(szValue)
                                Case "TRUSTEDSERVER"
                                    m_bTrustedServer = cUtilities.StringToBool(szValue)
                                Case "SEPCONNECTIONS"
                                Case "ENCRYPTED"
                                    bEncrypted = cUtilities.StringToBool(szValue)
                                Case "DATABASE"
                                    m_szDataBaseName = cUtilities.StringtoString(szValue)
                                Case "SHOWDATABASESELECTION"
                                    m_bShowDatabaseSelection = cUtilities.StringToBool(szValue)
                                Case "DATABASETYPE"


                            End Select
                        End If
                    End If
                Loop

                cUtilities.CloseStreamReader(sr)

                If m_eDatabase <> eDatabase.eLocalDB Then
                    If m_szServerName IsNot Nothing Then
                        If m_szServerName.ToLower.IndexOf("localdb") > -1 Then
                            m_eDatabase = eDatabase.eLocalDB
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Database Type Is Now : " & m_eDatabase & " Due To ServerName")
                        End If
                    End If
                End If


                If bEncrypted Then

                    m_szUser = DesEncryption.Decrypt(m_szUser, m_szEncKey)
                    m_szSAPassword = DesEncryption.Decrypt(m_szSAPassword, m_szEncKey)
                    m_szSAUser = DesEncryption.Decrypt(m_szSAUser, m_szEncKey)
                    m_szPass = DesEncryption.Decrypt(m_szPass, m_szEncKey)
                Else
                    SaveConfig(m_szServerName, m_bTrustedDatabase, m_szUser, m_szPass, m_szSAPassword, m_bTrustedServer, m_szSAUser, DatabaseName, m_bShowDatabaseSelection)
                End If

                bLoaded = True

            End If

        End SyncLock

        Return bLoaded
    End Function

    Public Shared Function SaveConfig(szServer As String, bTrust As Boolean, _
                                      szUser As String, szPass As String, szSaPassword As String, bTrustServer As Boolean, szSaUser As String, _
                                      szDatabaseName As String, bShowSelection As Boolean) As Boolean

        Dim szFileName As String = m_szAppPath & "dbconfig.txt"

        Dim sw As System.IO.StreamWriter = cUtilities.OpenStreamWriter(szFileName, False, False)

        If sw IsNot Nothing Then
            cUtilities.WriteLine(sw, "SERVER=" & szServer)
            cUtilities.WriteLine(sw, "TRUSTED=" & bTrust)
            cUtilities.WriteLine(sw, "USER=" & DesEncryption.Encrypt(szUser, m_szEncKey))
            cUtilities.WriteLine(sw, "PASS=" & DesEncryption.Encrypt(szPass, m_szEncKey))
            cUtilities.WriteLine(sw, "SAPASSWORD=" & DesEncryption.Encrypt(szSaPassword, m_szEncKey))
            cUtilities.WriteLine(sw, "TRUSTEDSERVER=" & bTrustServer)
            cUtilities.WriteLine(sw, "SAUSER=" & DesEncryption.Encrypt(szSaUser, m_szEncKey))
            cUtilities.WriteLine(sw, "ENCRYPTED=1")
            cUtilities.WriteLine(sw, "DATABASE=" & szDatabaseName)
            cUtilities.WriteLine(sw, "SHOWDATABASESELECTION=" & bShowSelection)
            cUtilities.WriteLine(sw, "MAXRETRYS=" & m_iMaxRetrys)
            cUtilities.CloseStreamWriter(sw)
            Return True
        End If

        Return False
    End Function


    ''' <summary>
    ''' Save Database Configuration To dbconfig.txt File
    ''' </summary>
    Public Shared Function UpdateDatabaseConfig(szAppPath As String) As Boolean
        Dim szFileName As String = szAppPath & "dbconfig.txt"
        Dim sw As System.IO.StreamWriter = Nothing
        sw = cUtilities.OpenStreamWriter(szFileName, False, False)


        If sw IsNot Nothing Then
            cUtilities.WriteLine(sw, "SERVER=" & m_szServerName)
            cUtilities.WriteLine(sw, "TRUSTED=" & m_bTrustedDatabase)
            cUtilities.WriteLine(sw, "USER=" & DesEncryption.Encrypt(m_szUser, m_szEncKey))
            cUtilities.WriteLine(sw, "PASS=" & DesEncryption.Encrypt(m_szPass, m_szEncKey))
            cUtilities.WriteLine(sw, "SAPASSWORD=" & DesEncryption.Encrypt(m_szSAPassword, m_szEncKey))
            cUtilities.WriteLine(sw, "TRUSTEDSERVER=" & m_bTrustedServer)
            cUtilities.WriteLine(sw, "SAUSER=" & DesEncryption.Encrypt(m_szSAUser, m_szEncKey))
            cUtilities.WriteLine(sw, "ENCRYPTED=1")
            cUtilities.WriteLine(sw, "DATABASE=" & m_szDataBaseName)
            cUtilities.WriteLine(sw, "SHOWDATABASESELECTION=" & m_bShowDatabaseSelection)
            cUtilities.CloseStreamWriter(sw)
            Return True
        End If

        Return False
    End Function

#End Region

    Public Property OrderBy As String
        Get
            Return m_szOrderBy
        End Get
        Set(value As String)
            m_szOrderBy = value
        End Set
    End Property


    Public Shared Property DatabaseName As String
        Get
            If m_szDataBaseName Is Nothing Then
                Return "EPOS"
            End If

            If m_szDataBaseName.Length = 0 Then
                Return "EPOS"
            End If
            Return m_szDataBaseName

        End Get
        Set(ByVal value As String)
            m_szDataBaseName = value
        End Set
    End Property

    Public Property SelectString As String
        Get
            If m_szSelectString Is Nothing Then
                Return String.Empty
            Else
                Return m_szSelectString

            End If
        End Get
        Set(value As String)
            m_szSelectString = value
        End Set
    End Property


    Public ReadOnly Property GetDataset() As DataSet
        Get
            Return m_ds
        End Get
    End Property

    Public ReadOnly Property GetRecord() As DataRow
        Get
            Return m_drow
        End Get
    End Property

    Public Overridable Sub Cache()

    End Sub

    Public Overridable Sub RemoveCacheRec(ByVal szKey As String)

    End Sub

    ''' <summary>
    ''' Initialize Demo Data
    ''' </summary>
    Public Overridable Sub InitDemoProgram()

    End Sub

    Public Overridable Function ExtractUpdate_Delete(ByVal szWhere As String) As Boolean
        Return True
    End Function

    Public Overridable Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cProgInfo) As Boolean
        Return True
    End Function

    Public Overridable Function FilterFields() As Collection
        Return Nothing
    End Function

    Public Property DataTable As DataTable
        Get
            Return m_dt
        End Get
        Set(value As DataTable)
            m_dt = value
        End Set
    End Property

    Public ReadOnly Property HasField(FieldName As String) As Boolean
        Get


            If FieldInfo IsNot Nothing Then
                If FieldName Is Nothing Then
                    Return False
                End If
                If FieldInfo.Contains(FieldName.ToUpper) Then
                    Return True
                End If
            End If

            Return False

        End Get
    End Property


    Public ReadOnly Property BoolValue(szFieldName As String) As Boolean

        Get
            Dim bVal As Boolean = False

            Select Case m_eDatabase

                Case eDatabase.eSqlCompact

                    If (m_ObjCompactDataReader IsNot Nothing) Then
                        If m_ObjCompactDataReader.IsClosed = False Then
                            Try
                                If m_ObjCompactDataReader(szFieldName) IsNot DBNull.Value Then
                                    bVal = CBool(m_ObjCompactDataReader(szFieldName))
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                    Else
                        Try
                            If m_drow IsNot Nothing Then
                                If m_drow(szFieldName) IsNot DBNull.Value Then
                                    bVal = CBool(m_drow(szFieldName))
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                    End If

                Case cRecordset.eDatabase.eLocalDB

                    If (m_ObjFullDataReader IsNot Nothing) Then
                        If m_ObjFullDataReader.IsClosed = False Then
                            Try
                                If m_ObjFullDataReader(szFieldName) IsNot DBNull.Value Then
                                    bVal = CBool(m_ObjFullDataReader(szFieldName))
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                    Else
                        Try
                            If m_drow IsNot Nothing Then
                                If m_drow(szFieldName) IsNot DBNull.Value Then
                                    bVal = CBool(m_drow(szFieldName))
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                    End If

                Case cRecordset.eDatabase.eSQLServerFull

                    If (m_ObjFullDataReader IsNot Nothing) Then
                        If m_ObjFullDataReader.IsClosed = False Then
                            Try
                                If m_ObjFullDataReader(szFieldName) IsNot DBNull.Value Then
                                    bVal = CBool(m_ObjFullDataReader(szFieldName))
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                    Else
                        Try
                            If m_drow IsNot Nothing Then
                                If m_drow(szFieldName) IsNot DBNull.Value Then
                                    bVal = CBool(m_drow(szFieldName))
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                    End If

                Case cRecordset.eDatabase.eAccess
                    If m_ODBC_Dr IsNot Nothing Then
                        Try
                            bVal = CBool(m_ODBC_Dr(szFieldName))
                        Catch ex As Exception

                        End Try
                    Else
                        Try
                            If m_drow IsNot Nothing Then
                                bVal = CBool(m_drow(szFieldName))
                            End If
                        Catch ex As Exception

                        End Try


                    End If

            End Select


            Return bVal
        End Get
    End Property

    Public ReadOnly Property DecimalValue(szFieldName As String) As Decimal

        Get
            Dim iVal As Decimal

            iVal = 0

            Select Case m_eDatabase

                Case eDatabase.eSqlCompact
                    If (m_ObjCompactDataReader IsNot Nothing) Then
                        If m_ObjCompactDataReader.IsClosed = False Then
                            If m_ObjCompactDataReader(szFieldName) IsNot DBNull.Value Then
                                Try
                                    iVal = CDec(m_ObjCompactDataReader(szFieldName))
                                Catch ex As Exception
                                    iVal = 0
                                End Try
                            Else
                                iVal = 0
                            End If
                        End If
                    Else
                        Try
                            If m_drow IsNot Nothing Then
                                If m_drow(szFieldName) IsNot DBNull.Value Then
                                    Try
                                        iVal = CDec(m_drow(szFieldName))
                                    Catch ex As Exception
                                        iVal = 0
                                    End Try
                                Else
                                    iVal = 0
                                End If
                            End If

                        Catch ex As Exception
                            iVal = 0
                        End Try
                    End If

                Case cRecordset.eDatabase.eLocalDB

                    If (m_ObjFullDataReader IsNot Nothing) Then
                        If m_ObjFullDataReader.IsClosed = False Then
                            Try
                                If m_ObjFullDataReader(szFieldName) IsNot DBNull.Value Then
                                    iVal = CDec(m_ObjFullDataReader(szFieldName))
                                Else
                                    iVal = 0
                                End If
                            Catch ex As Exception
                                iVal = 0
                            End Try
                        End If
                    Else
                        Try

                            If m_drow IsNot Nothing Then
                                If m_drow(szFieldName) IsNot DBNull.Value Then
                                    iVal = CDec(m_drow(szFieldName))
                                Else
                                    iVal = 0
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                    End If


                Case cRecordset.eDatabase.eSQLServerFull

                    If (m_ObjFullDataReader IsNot Nothing) Then
                        If m_ObjFullDataReader.IsClosed = False Then
                            Try
                                If m_ObjFullDataReader(szFieldName) IsNot DBNull.Value Then
                                    iVal = CDec(m_ObjFullDataReader(szFieldName))
                                Else
                                    iVal = 0
                                End If
                            Catch ex As Exception
                                iVal = 0
                            End Try
                        End If
                    Else
                        Try

                            If m_drow IsNot Nothing Then
                                If m_drow(szFieldName) IsNot DBNull.Value Then
                                    iVal = CDec(m_drow(szFieldName))
                                Else
                                    iVal = 0
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                    End If

                Case cRecordset.eDatabase.eAccess
                    If m_ODBC_Dr IsNot Nothing Then
                        Try
                            iVal = CDec(m_ODBC_Dr(szFieldName))
                        Catch ex As Exception
                            iVal = 0
                        End Try
                    Else
                        Try
                            If m_drow IsNot Nothing Then
                                iVal = CDec(m_drow(szFieldName))
                            End If
                        Catch ex As Exception
                            iVal = 0
                        End Try


                    End If

            End Select


            Return iVal
        End Get
    End Property


End Class
