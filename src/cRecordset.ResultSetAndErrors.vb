Imports System.Data.OleDb
Imports EposDatabase.cError
Imports EposDatabase.cLog
Imports ZipLib
Imports System.Web.HttpUtility
Imports System.Text
Imports System.Data.SqlServerCe
Imports System.Windows.Forms

Partial Public Class cRecordset

#Region "Globals"
#End Region

    Public Shared Sub CloseDatabase(ByVal bDispose As Boolean, ByVal szAppPath As String)

        ' These connections and the table list are Shared, so closing here affects every
        ' cRecordset instance.
        If Not m_arrExistingTables Is Nothing Then
            m_arrExistingTables.Clear()
        End If

        cLog.Log(szAppPath, cLog.eLogType.eEposErrors, "In CloseDataBase")

        'If There is a Full Connection Close it
        If Not m_ObjFullConnection Is Nothing Then
            If m_ObjFullConnection.State <> ConnectionState.Closed Then
                cLog.Log(szAppPath, cLog.eLogType.eEposErrors, "Closing FullConnection")
                Try
                    m_ObjFullConnection.Close()
                Catch ex As Exception

                End Try
            End If
            ' Without bDispose the connection objects are only closed and stay referenced. With it
            ' they are disposed and set to Nothing, and close and dispose failures are ignored
            ' either way.
            If bDispose Then
                Try
                    m_ObjFullConnection.Dispose()
                Catch ex As Exception

                End Try
                m_ObjFullConnection = Nothing
            End If
        End If

        'If there is a Compact Connection Close it
        If Not m_ObjCompactConnection Is Nothing Then
            If m_ObjCompactConnection.State <> ConnectionState.Closed Then
                cLog.Log(szAppPath, cLog.eLogType.eEposErrors, "Closing CompactConnection")
                Try
                    m_ObjCompactConnection.Close()
                Catch ex As Exception

                End Try
            End If
            If bDispose Then
                Try
                    m_ObjCompactConnection.Dispose()
                Catch ex As Exception
                End Try
                m_ObjCompactConnection = Nothing
            End If
        End If

        cLog.Log(szAppPath, cLog.eLogType.eEposErrors, "Out CloseDataBase")

    End Sub

    Public Function GetRecievedFieldVal(ByVal szField As String, ByVal arrBits() As String, ByVal arrFields As ArrayList) As String
        Dim FieldInfo As cFieldInfo
        Dim i As Integer
        Dim szVal As String

        szVal = String.Empty

        ' Position i in arrFields selects arrBits(i), so arrBits must be at least as long as the
        ' matched field's position. The name match ignores case, the first match wins, and Nothing
        ' entries are skipped. Returns "" when no field matches.
        For i = 0 To arrFields.Count - 1
            FieldInfo = arrFields(i)
            If Not FieldInfo Is Nothing Then
                If FieldInfo.FieldName.ToLower = szField.ToLower Then
                    szVal = arrBits(i)
                    Exit For
                End If
            End If
        Next

        Return szVal

    End Function

    Public Function Open(ByVal szSelectString As String, Optional ByVal bReadOnly As Boolean = False) As Boolean
        '*****************************************************
        ' A wrapper function to perform the Open method.
        ' Essentially it catches generic unhanded error
        ' conditions.  But the method itself should look
        ' after most database specific errors.  It sets
        ' the error to 555, which in this implementation
        ' indicates a generic error that is not trapped
        ' or handled.  Although the open may still return
        ' a valid FALSE to indicate a problem.
        '*****************************************************

        'Reset our error
        m_Error.ErrorCode = 0
        m_Error.Description = String.Empty
        ' The error and change flag are reset and the select string is stored before either open
        ' path runs.
        Me.SelectString = szSelectString
        m_bDataHasChanged = False

        Dim bOpenOK As Boolean = False

        ' The read-only path has no Try, so an exception from OpenReader reaches the caller. Only
        ' the other path turns exceptions into error 555.
        If bReadOnly Then
            bOpenOK = OpenReader()
        Else
            Try
                bOpenOK = Open()
            Catch ex As Exception
                m_Error.ErrorCode = 555  'Generic error
                m_Error.Description = ex.Message
            End Try
        End If

        Return bOpenOK

    End Function

    Public Sub ResetError()
        m_Error.Description = String.Empty
        m_Error.ErrorCode = 0
    End Sub

    Public ReadOnly Property ErrorDescription() As String
        '*****************************************************
        ' Returns the last error description from the
        ' library.
        '*****************************************************
        Get
            Return m_Error.Description
        End Get
    End Property

    Public Function GetLastError() As cRecordset.ERROR_STRUCT
        '*****************************************************
        ' Returns the last error from the internal error
        ' structure.
        '*****************************************************
        Dim oReturn As cRecordset.ERROR_STRUCT

        oReturn = m_Error

        Return oReturn

    End Function

    'Received blob fields from merge into seem to be string ? of bytes
    Private Function String_To_Bytes(ByVal strInput As String) As Byte()
        Dim iCounter As Integer = 0
        Dim iFromIndex As Integer = 0
        Dim lTemp As Long
        Dim iPosToRemove As Integer

        ' Everything up to and including the first "x" is dropped, so a "0x" prefix is removed.
        ' Any later "x" stays in the string and makes the hex parse throw.
        iPosToRemove = CInt(strInput.IndexOf("x"))
        If iPosToRemove > -1 Then
            strInput = strInput.Substring(iPosToRemove + 1)
        End If

        ' Sized for two hex characters per byte after the prefix is removed, e.g. "0A1B" has
        ' length 4, so 4 / 2 - 1 = 1 and the array holds two bytes. An empty string gives an upper
        ' bound of -1, an empty array, and no loop passes.
        Dim Output(CInt(strInput.Length / 2 - 1)) As Byte

        ' Reads whole pairs only. A trailing single character is never parsed, and a non-hex pair
        ' throws from Convert.ToInt32.
        Do While strInput.Length > iFromIndex + 1
            lTemp = System.Convert.ToInt32(strInput.Substring(iFromIndex, 2), 16)
            Output(iCounter) = Convert.ToByte(lTemp)
            iFromIndex = iFromIndex + 2
            iCounter = iCounter + 1
        Loop

        Return Output

    End Function

    Public ReadOnly Property OpenResultSetItemString(ByVal iIndex As Integer) As String
        Get
            Dim sTemp As String = String.Empty

            'Take carer here if you call this - no checks are done re - datatype of indexed field
            If (Not m_ObjCompactResultSet Is Nothing) AndAlso (Not m_ObjCompactResultSet.IsDBNull(iIndex)) Then
                Try
                    sTemp = m_ObjCompactResultSet.GetString(iIndex)
                Catch ex As Exception
                    ' A failed GetString, such as from a non-string column, falls through to the
                    ' "" default below. Values that are read have trailing blanks trimmed.
                    sTemp = Nothing
                End Try
            End If
            If sTemp Is Nothing Then
                sTemp = String.Empty
            Else
                sTemp = RTrim(sTemp)
            End If
            Return sTemp
        End Get
    End Property
    Public ReadOnly Property OpenResultSetItemLong(ByVal iIndex As Integer) As Long
        Get
            Dim lTemp As Long = 0

            'Take carer here if you call this - no checks are done re - datatype of indexed field
            If (Not m_ObjCompactResultSet Is Nothing) AndAlso (Not m_ObjCompactResultSet.IsDBNull(iIndex)) Then
                Try
                    ' A null result set, a DBNull or a failed typed read returns 0, which cannot
                    ' be told apart from a stored zero. The Int, Decimal and Bool getters follow
                    ' the same rule.
                    lTemp = m_ObjCompactResultSet.GetInt64(iIndex)
                Catch ex As Exception
                End Try
            End If

            Return lTemp
        End Get
    End Property
    Public ReadOnly Property OpenResultSetItemDecimal(ByVal iIndex As Integer) As Decimal
        Get
            Dim nTemp As Decimal = 0

            'Take carer here if you call this - no checks are done re - datatype of indexed field
            If (Not m_ObjCompactResultSet Is Nothing) AndAlso (Not m_ObjCompactResultSet.IsDBNull(iIndex)) Then
                Try
                    nTemp = m_ObjCompactResultSet.GetDecimal(iIndex)
                Catch ex As Exception

                End Try
            End If

            Return nTemp
        End Get
    End Property
    Public ReadOnly Property OpenResultSetItemDate(ByVal iIndex As Integer) As Date
        Get
            Dim dDate As Date

            'Take carer here if you call this - no checks are done re - datatype of indexed field
            If Not (m_ObjCompactResultSet Is Nothing) Then
                If Not m_ObjCompactResultSet.IsDBNull(iIndex) Then
                    Try
                        dDate = m_ObjCompactResultSet.GetDateTime(iIndex)
                    Catch ex As Exception
                    End Try
                Else
                    dDate = New Date(1900, 1, 1)
                End If
            End If
            ' Covers both a missing result set and a failed conversion, where dDate keeps the
            ' default year 1. Callers therefore never receive a date earlier than 1 Jan 1900.
            If dDate.Year < 1900 Then
                dDate = New Date(1900, 1, 1)
            End If
            Return dDate
        End Get
    End Property
    Public ReadOnly Property OpenResultSetItemInt(ByVal iIndex As Integer) As Integer
        Get
            Dim iTemp As Integer = 0

            'Take carer here if you call this - no checks are done re - datatype of indexed field
            If (Not m_ObjCompactResultSet Is Nothing) AndAlso (Not m_ObjCompactResultSet.IsDBNull(iIndex)) Then
                Try
                    iTemp = m_ObjCompactResultSet.GetInt32(iIndex)
                Catch ex As Exception

                End Try
            End If

            Return iTemp
        End Get
    End Property
    Public ReadOnly Property OpenResultSetItemBool(ByVal iIndex As Integer) As Boolean
        Get
            Dim bTemp As Boolean = False

            'Take carer here if you call this - no checks are done re - datatype of indexed field
            If (Not m_ObjCompactResultSet Is Nothing) AndAlso (Not m_ObjCompactResultSet.IsDBNull(iIndex)) Then
                Try
                    bTemp = m_ObjCompactResultSet.GetBoolean(iIndex)
                Catch ex As Exception

                End Try
            End If

            Return bTemp
        End Get
    End Property
    Public ReadOnly Property OpenResultSetItem(ByVal iIndex As Integer) As Object
        '******************************************************************************************************
        ' returns ObjectResultSet item
        '******************************************************************************************************
        Get

            Dim varTemp As Object = Nothing
            Dim bSetDefault As Boolean = False

            If Not m_ObjCompactResultSet Is Nothing Then
                Try
                    varTemp = m_ObjCompactResultSet.Item(iIndex)
                Catch ex As Exception
                    varTemp = Nothing
                End Try
            End If

            If varTemp Is Nothing Then
                bSetDefault = True
            ElseIf varTemp Is DBNull.Value Then
                bSetDefault = True
            ElseIf TypeOf varTemp Is String Then
                'Trim trailing blanks
                varTemp = varTemp.ToString.TrimEnd
            End If

            ' A null, DBNull or failed read becomes "" for string and varchar fields and a boxed
            ' Integer 0 for every other type. This needs a FieldInfo entry at the same index as
            ' the column.
            If bSetDefault Then
                Select Case CType(Me.FieldInfo.Item(iIndex), cFieldInfo).Type
                    Case cFieldInfo.enumdbFieldType.StringField, cFieldInfo.enumdbFieldType.VarCharField
                        varTemp = String.Empty
                    Case Else
                        varTemp = 0
                End Select
            End If

            Return varTemp

        End Get
    End Property

    Public Function OpenResultSetRead() As Boolean
        '*****************************************************
        ' Performs a Read on the database.
        '*****************************************************

        If m_ObjCompactResultSet Is Nothing Then
            Return False
        Else
            ' SqlCeResultSet derives from SqlCeDataReader, so this advances one row. It returns
            ' False past the last row or when no result set is open.
            Return DirectCast(m_ObjCompactResultSet, SqlCeDataReader).Read()
        End If

    End Function
    Public Function OpenResultSet(ByVal szWhere As String, ByVal szOrderBy As String) As Boolean
        '*****************************************************
        ' Performs a SQL-SELECT on the database.
        '*****************************************************
        Dim bReturn As Boolean
        Dim objCommand As SqlCeCommand
        Dim objField As cFieldInfo
        Dim szSQLString As String
        Dim i As Integer
        Dim oFieldInfo As cActualFieldInfo

        objCommand = m_ObjCompactCommand

        'Build an SQL-Statement to return the current data
        szSQLString = "Select "
        ' Columns are selected in FieldInfo order, so the index passed to the OpenResultSetItem
        ' getters matches the position in FieldInfo.
        For i = 0 To Me.FieldInfo.Items.Count - 1
            objField = Me.FieldInfo.Items(i)
            szSQLString = szSQLString & objField.FieldName
            If i <> Me.FieldInfo.Items.Count - 1 Then
                szSQLString = szSQLString & ","
            End If
        Next
        szSQLString = szSQLString & " FROM " & Me.TableName

        ' The where and order-by text is appended as given. Neither may be Nothing, because
        ' reading Length would throw.
        If szWhere.Length > 0 Then
            szSQLString = szSQLString & " WHERE " & szWhere
        End If
        If szOrderBy.Length > 0 Then
            szSQLString = szSQLString & " ORDER BY " & szOrderBy
        End If

        Try
            ' Replaces the command held by this instance with a new one on the shared compact
            ' connection. If the connection is missing or fails, the error is logged and nothing
            ' is executed.
            m_ObjCompactCommand = m_ObjCompactConnection.CreateCommand()
        Catch ex As Exception
            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
            m_ObjCompactCommand = Nothing
            m_ObjCompactResultSet = Nothing
        End Try

        If Not (m_ObjCompactCommand Is Nothing) Then

            'New Compact Edition
            m_ObjCompactCommand.CommandType = CommandType.Text
            m_ObjCompactCommand.CommandText = szSQLString

            Try
                m_ObjCompactResultSet = m_ObjCompactCommand.ExecuteResultSet(ResultSetOptions.None)
            Catch ex As Exception
                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
                Me.Close()
            End Try

        End If

        If Not (m_ObjCompactResultSet Is Nothing) Then
            m_FieldCount = 0

            For i = 0 To DirectCast(m_ObjCompactResultSet, SqlCeDataReader).FieldCount - 1

                '05Feb08. 0 = access DB ... fields, run an query to get the fields from the database.
                'as this is ussed to check the datatype of the fields to be returned.
                If i = 0 Then
                    If m_CollFields Is Nothing Then
                        m_CollFields = New cCollection
                    Else
                        m_CollFields.Clear()
                    End If
                End If
                oFieldInfo = New cActualFieldInfo
                ' Names and types come from the columns the database actually returned. They can
                ' differ from FieldInfo, and m_FieldCount ends up equal to that column count.
                oFieldInfo.FieldName() = DirectCast(m_ObjCompactResultSet, SqlCeDataReader).GetName(i)
                oFieldInfo.DataType = DirectCast(m_ObjCompactResultSet, SqlCeDataReader).GetFieldType(i)
                m_CollFields.AddItem(oFieldInfo.FieldName, oFieldInfo)
                m_FieldCount = m_FieldCount + 1

            Next i

            bReturn = True

        Else
            bReturn = False
        End If

        'Return the opened state
        Return bReturn

    End Function

    ''' <summary>
    ''' Parameter order must match UpdateControlText and UpdateProgressBar, because Invoke passes
    ''' the object array positionally.
    ''' </summary>
    Private Delegate Sub DelegateUpdateControlText(ByVal control As Control, ByVal strVal As String)
    Private Delegate Sub DelegateUpdateProgressBar(ByVal control As ProgressBar, ByVal iVal As Integer)

    Private Sub UpdateControlText(ByVal objControl As Control, ByVal szText As String)
        'Gets around problem updating a control on different thread than one its created on
        'Add Error handling as the form will be closed as go is done
        If Not objControl Is Nothing Then
            ' Re-enters this same method on the control's creating thread. Invoke blocks until it
            ' finishes, and failures there, such as a closed form, are swallowed.
            If objControl.InvokeRequired = True Then
                Dim de As New DelegateUpdateControlText(AddressOf UpdateControlText)
                Try
                    objControl.Invoke(de, New Object() {objControl, szText})
                Catch ex As Exception

                End Try
            Else
                objControl.Text = szText
                ' Forces an immediate repaint so the text shows during long work on the calling
                ' thread.
                objControl.Update()
            End If
        End If
    End Sub
    Private Sub UpdateProgressBar(ByVal objControl As ProgressBar, ByVal iVal As Integer)
        'Gets around problem updating a control on different thread than one its created on
        'Add Error handling as the form will be closed as go is done
        If Not objControl Is Nothing Then
            If objControl.InvokeRequired = True Then
                Dim de As New DelegateUpdateProgressBar(AddressOf UpdateProgressBar)
                Try
                    objControl.Invoke(de, New Object() {objControl, iVal})
                Catch ex As Exception

                End Try
            Else
                ' A value of 0 resets the range to 0–100. On the direct path a value outside
                ' Minimum..Maximum throws ArgumentOutOfRangeException uncaught.
                If iVal = 0 Then
                    objControl.Maximum = 100
                    objControl.Minimum = 0
                End If
                objControl.Value = iVal
                objControl.Update()
            End If
        End If
    End Sub

End Class
