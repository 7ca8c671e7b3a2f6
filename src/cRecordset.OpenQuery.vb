Imports System
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports System.Data.Odbc
Imports System.Data.SqlServerCe
Partial Public Class cRecordset

    '=========================================================================================================
    ' Member variables
    '=========================================================================================================

    '=========================================================================================================
    ' Cache for shared connection object
    '=========================================================================================================
    '=========================================================================================================
    ' Public functions
    '=========================================================================================================
    ' Open database connection
    Public Function Open() As Boolean
        Dim I As Integer
        m_Error.Description = String.Empty
        GetTableName()
        If Not OpenConnection() Then
            Return False
        End If

        Select Case m_eDatabase
            Case eDatabase.eSqlCompact
                If Mid(SelectString, 1, 6).ToUpper = "SELECT" Then
                    'Release Select and Command objects
                    If Not m_ObjCompactCommandBuilder Is Nothing Then
                        DisposeCompactDataAdaptor(m_ObjCompactCommandBuilder.DataAdapter)
                        m_ObjCompactCommandBuilder.Dispose()
                        m_ObjCompactCommandBuilder = Nothing
                    End If
                    m_ObjCompactDataAdaptor = New SqlCeDataAdapter(SelectString, m_ObjCompactConnection)
                    m_ObjCompactCommandBuilder = New SqlCeCommandBuilder(m_ObjCompactDataAdaptor)

                    m_ds = New DataSet(m_szTableName & "_DS")
                    Try
                        m_ObjCompactDataAdaptor.FillSchema(m_ds, SchemaType.Source, m_szTableName)
                    Catch ex As Exception
                        m_ObjCompactDataAdaptor.Dispose()
                        m_ObjCompactDataAdaptor = Nothing
                        m_Error.Description = ex.Message
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                    End Try

                    If Not m_ObjCompactDataAdaptor Is Nothing Then
                        m_ds.EnforceConstraints = False
                        Try
                            m_ObjCompactDataAdaptor.Fill(m_ds, m_szTableName)
                        Catch ex As Exception
                            m_ObjCompactDataAdaptor.Dispose()
                            m_ObjCompactDataAdaptor = Nothing
                            m_Error.Description = ex.Message
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        End Try
                    End If

                    If Not m_ObjCompactDataAdaptor Is Nothing Then
                        m_dt = m_ds.Tables(m_szTableName)
                        m_FieldCount = 0
                        For I = 0 To m_dt.Columns.Count - 1
                            If I = 0 Then
                                'Initialise FieldInfo collection
                                If m_CollFields Is Nothing Then
                                    m_CollFields = New cCollection()
                                Else
                                    m_CollFields.Clear()
                                End If
                            End If
                            Dim InfoObj As New cActualFieldInfo
                            InfoObj.FieldName = m_dt.Columns(I).ColumnName.ToString()
                            InfoObj.FieldType = m_dt.Columns(I).DataType.FullName
                            InfoObj.FieldSize = m_dt.Columns(I).MaxLength
                            InfoObj.DataType = m_dt.Columns(I).DataType
                            m_CollFields.AddItem(m_dt.Columns(I).ColumnName.ToString(), InfoObj)
                            m_FieldCount = m_FieldCount + 1
                        Next
                        If m_dt.Rows.Count = 0 Then
                            m_ID = -1
                            mEOF = True
                            m_lRecPos = -1
                        Else
                            m_lRecPos = 0
                            m_drow = m_dt.Rows(m_lRecPos)
                            Try
                                m_ID = m_drow.Item(0)
                            Catch ex As Exception
                                m_Error.Description = ex.Message
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                                m_ID = -99
                            End Try
                            mEOF = False
                        End If
                    Else
                        Close()
                        Return False
                    End If
                    m_bISOpen = True
                    m_lOpenTableCount += 1
                    Return True
                Else
                    Close()
                    Return False
                End If

            Case eDatabase.eLocalDB
                If Mid(SelectString, 1, 6).ToUpper = "SELECT" Then
                    'Release Select and Command objects
                    If Not m_ObjFullCommandBuilder Is Nothing Then
                        DisposeFullDataAdaptor(m_ObjFullCommandBuilder.DataAdapter)
                        m_ObjFullCommandBuilder.Dispose()
                        m_ObjFullCommandBuilder = Nothing
                    End If
                    m_ObjFullDataAdaptor = New SqlDataAdapter(SelectString, m_ObjFullConnection)
                    m_ObjFullCommandBuilder = New SqlCommandBuilder(m_ObjFullDataAdaptor)

                    m_ds = New DataSet(m_szTableName & "_DS")
                    Dim blRecordFound As Boolean = False
                    For I = 1 To 2
                        m_Error.Description = String.Empty
                        Try
                            m_ObjFullDataAdaptor.FillSchema(m_ds, SchemaType.Source, m_szTableName)
                            blRecordFound = True
                        Catch ex As Exception
                            m_Error.Description = ex.Message
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        End Try

                        If blRecordFound OrElse m_Error.Description.ToLower.IndexOf("invalid object name") > -1 Then
                            Exit For
                        End If
                    Next

                    If Not blRecordFound Then
                        Try
                            m_ObjFullDataAdaptor.Dispose()
                        Catch ex As Exception
                        End Try
                        m_ObjFullDataAdaptor = Nothing
                    End If

                    If Not m_ObjFullDataAdaptor Is Nothing Then
                        ' Disable constraints
                        m_ds.EnforceConstraints = False

                        Try
                            m_ObjFullDataAdaptor.Fill(m_ds, m_szTableName)
                        Catch ex As Exception
                            m_ObjFullDataAdaptor.Dispose()
                            m_ObjFullDataAdaptor = Nothing
                            m_Error.Description = ex.Message
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        End Try
                    End If

                    If Not m_ObjFullDataAdaptor Is Nothing Then
                        m_dt = m_ds.Tables(m_szTableName)
                        m_FieldCount = 0
                        For I = 0 To m_dt.Columns.Count - 1
                            If I = 0 Then
                                'Initialise FieldInfo collection
                                If m_CollFields Is Nothing Then
                                    m_CollFields = New cCollection()
                                Else
                                    m_CollFields.Clear()
                                End If
                            End If
                            Dim InfoObj As New cActualFieldInfo
                            InfoObj.FieldName = m_dt.Columns(I).ColumnName.ToString()
                            InfoObj.FieldType = m_dt.Columns(I).DataType.FullName
                            InfoObj.FieldSize = m_dt.Columns(I).MaxLength
                            InfoObj.DataType = m_dt.Columns(I).DataType
                            m_CollFields.AddItem(m_dt.Columns(I).ColumnName.ToString(), InfoObj)
                            m_FieldCount = m_FieldCount + 1
                        Next
                        If m_dt.Rows.Count = 0 Then
                            m_ID = -1
                            mEOF = True
                            m_lRecPos = -1
                        Else
                            m_lRecPos = 0
                            m_drow = m_dt.Rows(m_lRecPos)
                            Try
                                m_ID = m_drow.Item(0)
                            Catch ex As Exception
                                m_Error.Description = ex.Message
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                                m_ID = -99
                            End Try
                            mEOF = False
                        End If
                    Else
                        Close()
                        Return False
                    End If
                    m_bISOpen = True
                    m_lOpenTableCount += 1
                    Return True
                Else
                    Close()
                    Return False
                End If
            Case eDatabase.eSQLServerFull
                If Mid(SelectString, 1, 6).ToUpper = "SELECT" Then
                    'Release Select and Command objects
                    If Not m_ObjFullCommandBuilder Is Nothing Then
                        DisposeFullDataAdaptor(m_ObjFullCommandBuilder.DataAdapter)
                        m_ObjFullCommandBuilder.Dispose()
                        m_ObjFullCommandBuilder = Nothing
                    End If
                    m_ObjFullDataAdaptor = New SqlDataAdapter(SelectString, m_ObjFullConnection)
                    m_ObjFullCommandBuilder = New SqlCommandBuilder(m_ObjFullDataAdaptor)

                    m_ds = New DataSet(m_szTableName & "_DS")
                    Dim blRecordFound As Boolean = False
                    For I = 1 To 2
                        m_Error.Description = String.Empty
                        Try
                            m_ObjFullDataAdaptor.FillSchema(m_ds, SchemaType.Source, m_szTableName)
                            blRecordFound = True
                        Catch ex As Exception
                            m_Error.Description = ex.Message
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        End Try

                        If blRecordFound OrElse m_Error.Description.ToLower.IndexOf("invalid object name") > -1 Then
                            Exit For
                        End If
                    Next

                    If Not blRecordFound Then
                        Try
                            m_ObjFullDataAdaptor.Dispose()
                        Catch ex As Exception
                        End Try
                        m_ObjFullDataAdaptor = Nothing
                    End If

                    If Not m_ObjFullDataAdaptor Is Nothing Then
                        ' Disable constraints
                        m_ds.EnforceConstraints = False

                        Try
                            m_ObjFullDataAdaptor.Fill(m_ds, m_szTableName)
                        Catch ex As Exception
                            m_ObjFullDataAdaptor.Dispose()
                            m_ObjFullDataAdaptor = Nothing
                            m_Error.Description = ex.Message
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        End Try
                    End If

                    If Not m_ObjFullDataAdaptor Is Nothing Then
                        m_dt = m_ds.Tables(m_szTableName)
                        m_FieldCount = 0
                        For I = 0 To m_dt.Columns.Count - 1
                            If I = 0 Then
                                'Initialise FieldInfo collection
                                If m_CollFields Is Nothing Then
                                    m_CollFields = New cCollection()
                                Else
                                    m_CollFields.Clear()
                                End If
                            End If
                            Dim InfoObj As New cActualFieldInfo
                            InfoObj.FieldName = m_dt.Columns(I).ColumnName.ToString()
                            InfoObj.FieldType = m_dt.Columns(I).DataType.FullName
                            InfoObj.FieldSize = m_dt.Columns(I).MaxLength
                            InfoObj.DataType = m_dt.Columns(I).DataType
                            m_CollFields.AddItem(m_dt.Columns(I).ColumnName.ToString(), InfoObj)
                            m_FieldCount = m_FieldCount + 1
                        Next
                        If m_dt.Rows.Count = 0 Then
                            m_ID = -1
                            mEOF = True
                            m_lRecPos = -1
                        Else
                            m_lRecPos = 0
                            m_drow = m_dt.Rows(m_lRecPos)
                            Try
                                m_ID = m_drow.Item(0)
                            Catch ex As Exception
                                m_Error.Description = ex.Message
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                                m_ID = -99
                            End Try
                            mEOF = False
                        End If
                    Else
                        Close()
                        Return False
                    End If
                    m_bISOpen = True
                    m_lOpenTableCount += 1
                    Return True
                Else
                    Close()
                    Return False
                End If


            Case eDatabase.eAccess
                If Mid(SelectString, 1, 6).ToUpper = "SELECT" Then
                    'Release Select and Command objects
                    If Not m_ODBC_CommandBuilder Is Nothing Then
                        DisposeDataAdaptor(m_ODBC_CommandBuilder.DataAdapter)
                        m_ODBC_CommandBuilder.Dispose()
                        m_ODBC_CommandBuilder = Nothing
                    End If
                    m_ODBC_Da = New OdbcDataAdapter(SelectString, m_ODBC_Connection)
                    m_ODBC_CommandBuilder = New OdbcCommandBuilder(m_ODBC_Da)

                    m_ds = New DataSet(m_szTableName & "_DS")
                    Try
                        m_ODBC_Da.FillSchema(m_ds, SchemaType.Source, m_szTableName)
                    Catch ex As Exception
                        m_ODBC_Da.Dispose()
                        m_ODBC_Da = Nothing
                        m_Error.Description = ex.Message
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                    End Try

                    If Not m_ODBC_Da Is Nothing Then
                        m_ds.EnforceConstraints = False
                        Try
                            m_ODBC_Da.Fill(m_ds, m_szTableName)
                        Catch ex As Exception
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                            Close()
                            m_Error.Description = ex.Message
                            Return False
                        End Try
                        m_dt = m_ds.Tables(m_szTableName)
                        m_FieldCount = 0
                        For I = 0 To m_dt.Columns.Count - 1
                            If I = 0 Then
                                'Initialise FieldInfo collection
                                If m_CollFields Is Nothing Then
                                    m_CollFields = New cCollection()
                                Else
                                    m_CollFields.Clear()
                                End If
                            End If
                            Dim InfoObj As New cActualFieldInfo
                            InfoObj.FieldName = m_dt.Columns(I).ColumnName.ToString()
                            InfoObj.FieldType = m_dt.Columns(I).DataType.FullName
                            InfoObj.FieldSize = m_dt.Columns(I).MaxLength
                            InfoObj.DataType = m_dt.Columns(I).DataType
                            m_CollFields.AddItem(m_dt.Columns(I).ColumnName.ToString(), InfoObj)
                            m_FieldCount = m_FieldCount + 1
                        Next
                        If m_dt.Rows.Count = 0 Then
                            m_ID = -1
                            mEOF = True
                            m_lRecPos = -1
                        Else
                            m_lRecPos = 0
                            m_drow = m_dt.Rows(m_lRecPos)
                            Try
                                m_ID = m_drow.Item(0)
                            Catch ex As Exception
                                m_Error.Description = ex.Message
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                                m_ID = -99
                            End Try
                            mEOF = False
                        End If
                    Else
                        Close()
                        Return False
                    End If
                    m_bISOpen = True
                    m_lOpenTableCount += 1
                    Return True
                Else
                    Close()
                    Return False
                End If

        End Select
        Return False

    End Function

    Public Function MakeFilter(ByVal szFilterField As String,
                                ByVal szFilter As String) As String
        Dim szFilterType As String = String.Empty
        Dim bLike As Boolean = False
        Dim szThisFilter As String = String.Empty
        Dim dFilterValue As Decimal
        If Not szFilter Is Nothing AndAlso szFilterField <> String.Empty Then
            Dim nPos As Integer = szFilterField.IndexOf("LIKE")
            If nPos > -1 Then
                szFilterField = szFilterField.Substring(0, nPos - 1)
                bLike = True
            End If
            ' Text and date fields always take the value quoted. Any other field takes it unquoted
            ' only as a number; text that is no number is quoted too, so it never runs as SQL.
            Select Case If(bLike, cFieldInfo.enumdbFieldType.StringField, GetFieldInfo(szFilterField).Type)
                Case cFieldInfo.enumdbFieldType.StringField, cFieldInfo.enumdbFieldType.nVarCharField, cFieldInfo.enumdbFieldType.VarCharField, cFieldInfo.enumdbFieldType.DateTime, cFieldInfo.enumdbFieldType.SmallDateTime
                    szFilterType = "'"
                Case Else
                    szFilterType = If(Decimal.TryParse(szFilter, dFilterValue), String.Empty, "'")
            End Select
            If Not bLike Then
                szThisFilter &= " WHERE " & szFilterField & " = "
            Else
                szThisFilter &= " WHERE " & szFilterField & " LIKE "
            End If

            szThisFilter &= szFilterType

            If bLike Then
                szThisFilter &= "%"
            End If
            If szFilterType = "'" Then
                szThisFilter &= szFilter.Replace("'", "''")
            Else
                szThisFilter &= dFilterValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
            End If
            If bLike Then
                szThisFilter &= "%"
            End If

            szThisFilter &= szFilterType & " "
        End If
        Return szThisFilter
    End Function

    Private Sub ExecuteReader()
        If Not m_ObjFullCommand Is Nothing Then
            m_ObjFullCommand.Dispose()
            m_ObjFullCommand = Nothing
        End If

        m_ObjFullCommand = New SqlCommand(SelectString, m_ObjFullConnection)
        Try
            m_ObjFullDataReader = m_ObjFullCommand.ExecuteReader
            m_Error.ErrorCode = 0
            m_Error.Description = String.Empty
        Catch ex As Exception
            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
            Dim InvalidTableName As Boolean = ex.Message.ToLower.Contains("invalid object name")
            m_Error.ErrorCode = -999999
            m_Error.Description = ex.Message
            If Not m_ObjFullDataReader Is Nothing Then
                m_ObjFullDataReader.Close()
                m_ObjFullDataReader.Dispose()
                m_ObjFullDataReader = Nothing
            End If
            HandleException(ex, SelectString, False)
        End Try
    End Sub

End Class
