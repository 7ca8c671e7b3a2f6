' Adds scalar aggregate queries and typed field getters to a recordset that can work against four
' database kinds, chosen by m_eDatabase: full SQL Server, SQL Server Compact, LocalDB, and Access
' through ODBC. Sum, MaxTime and NextNo each build a one-column SELECT over Me.TableName with an
' optional WHERE and call OpenConnection first. The full SQL Server and LocalDB cases then go
' through GetDatabaseValue. The Compact and ODBC cases run their own reader, take the first column
' of the first row, and dispose the reader and then the command. The getters read a named column
' from the current position: a data row in m_drow wins, and otherwise the reader for the active
' database kind is used. Errors are logged through cLog with the table name and turned into
' default values rather than raised to the caller.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.Data.Odbc
Imports System.Windows.Forms

Partial Public Class cRecordset

#Region "Members"


#End Region

    ''' <summary>
    ''' Returns the SQL SUM of szField over the table, limited by szWhereClause when one is given.
    ''' The result is 0 when the connection cannot be opened, when the sum is NULL (for example when
    ''' no rows match), or when the value cannot be converted, so callers cannot tell these cases
    ''' from a true zero. For a database kind not handled by the Select Case, Tot keeps its initial
    ''' 0.
    ''' </summary>
    Public Function Sum(ByVal szField As String, ByVal szWhereClause As String) As Double
        Dim Tot As Double = 0
        ' szField and szWhereClause are pasted into the SQL text exactly as passed, so both must
        ' be valid SQL fragments. Example: Sum("Qty", "Id > 5") on table Orders produces "Select
        ' SUM(Qty) From Orders WHERE Id > 5".
        Dim szSQL As String = "Select SUM(" + szField + ") From " + Me.TableName

        ' A clause that is Nothing also adds no WHERE, because Visual Basic string comparison
        ' treats Nothing as equal to an empty string.
        If szWhereClause <> String.Empty Then
            szSQL = szSQL + " WHERE " + szWhereClause
        End If

        ' The connection must be open before any branch uses the connection fields below; a
        ' failure here returns early with 0.
        If Me.OpenConnection(Nothing) = False Then
            Return 0
        End If

        Select Case m_eDatabase

            Case cRecordset.eDatabase.eSQLServerFull

                ' A Nothing result is mapped to 0. If the scalar instead comes back as DBNull,
                ' CDbl throws and the Catch also yields 0.
                Dim objValu As Object = GetDatabaseValue(szSQL)

                If IsNothing(objValu) Then
                    Tot = 0
                Else
                    Try
                        Tot = CDbl(objValu)
                    Catch ex As Exception
                        Tot = 0
                    End Try
                End If

            Case cRecordset.eDatabase.eSqlCompact

                Dim dr As SqlCeDataReader
                Dim obj_Command As New SqlServerCe.SqlCeCommand(szSQL, m_ObjCompactConnection)

                ' A failed execute is logged and leaves dr as Nothing. The read and the reader
                ' disposal are then skipped, but the command is still disposed at the end of the
                ' branch.
                Try
                    dr = obj_Command.ExecuteReader
                Catch ex As Exception
                    cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " + ex.Message + " Table = " + Me.TableName)
                    dr = Nothing
                End Try

                If Not dr Is Nothing Then
                    Dim bOK As Boolean

                    Try
                        ' Read returns False when there is no row, and an exception during the
                        ' read is treated the same way. In both cases Tot stays 0.
                        bOK = dr.Read
                    Catch ex As Exception
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " + ex.Message + " Table = " + Me.TableName)
                        bOK = False
                    End Try

                    If bOK Then
                        ' SUM over zero matching rows yields NULL, which is reported as 0 here.
                        ' Any other value is converted to Double by implicit late-bound conversion
                        ' on the next assignment.
                        If dr.GetValue(0) Is System.DBNull.Value Then
                            Tot = 0
                        Else
                            Tot = dr.GetValue(0)
                        End If

                    End If

                    ' The reader is disposed before the command it came from, and only when it was
                    ' actually created.
                    DisposeCEDataReader(dr)
                End If


                DisposeCESQLCommand(obj_Command)

            ' The LocalDB case is handled exactly like full SQL Server, through GetDatabaseValue.
            Case cRecordset.eDatabase.eLocalDB
                Dim objValu As Object = GetDatabaseValue(szSQL)

                If IsNothing(objValu) Then
                    Tot = 0
                Else
                    Try
                        Tot = CDbl(objValu)
                    Catch ex As Exception
                        Tot = 0
                    End Try
                End If

            ' The Access case mirrors the Compact case, using the ODBC connection and ODBC reader
            ' types.
            Case cRecordset.eDatabase.eAccess
                Dim dr As OdbcDataReader

                Dim obj_Command As New OdbcCommand(szSQL, m_ODBC_Connection)

                Try
                    dr = obj_Command.ExecuteReader
                Catch ex As Exception
                    cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " + ex.Message + " Table = " + Me.TableName)
                    dr = Nothing
                End Try


                If Not dr Is Nothing Then

                    Dim bOK As Boolean

                    Try
                        bOK = dr.Read
                    Catch ex As Exception
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " + ex.Message + " Table = " + Me.TableName)
                        bOK = False
                    End Try

                    If bOK Then
                        If dr.GetValue(0) Is System.DBNull.Value Then
                            Tot = 0
                        Else
                            Tot = dr.GetValue(0)
                        End If
                    End If


                    DisposeODBCDataReader(dr)
                End If

                DisposeODBCSQLCommand(obj_Command)

        End Select

        Return Tot

    End Function


    ''' <summary>
    ''' Returns szField from the current position as Long. m_drow is used when set; otherwise the
    ''' reader that matches m_eDatabase is used. DBNull gives 0. An exception is logged, and Valu
    ''' keeps its default of 0 because it is only assigned on success. If the matching reader is
    ''' Nothing, control falls through the Select Case and also returns 0.
    ''' </summary>
    Public ReadOnly Property GetLongValue(ByVal szField As String) As Long
        Get
            Dim Valu As Long

            If Not m_drow Is Nothing Then
                Try
                    If Not m_drow(szField) Is Convert.DBNull Then
                        ' The Object is narrowed to Long by Visual Basic conversion, which rounds
                        ' to the nearest even integer on ties. A stored 3.7 reads as 4, and a
                        ' stored 2.5 reads as 2.
                        Valu = m_drow(szField)
                    Else
                        Return 0
                    End If
                Catch ex As Exception
                    cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " + ex.Message + " Table = " + Me.TableName)
                End Try
            Else
                ' The reader is only consulted when no data row is loaded, so a stale m_drow would
                ' take priority over a live reader.
                Select Case m_eDatabase

                    Case cRecordset.eDatabase.eSqlCompact
                        If Not m_ObjCompactDataReader Is Nothing Then
                            Try
                                If Not m_ObjCompactDataReader(szField) Is Convert.DBNull Then
                                    Valu = m_ObjCompactDataReader(szField)
                                Else
                                    Return 0
                                End If
                            Catch ex As Exception
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " + ex.Message + " Table = " + Me.TableName)
                            End Try
                            Return Valu
                        End If
                    ' LocalDB and full SQL Server share the m_ObjFullDataReader field, so these
                    ' two cases behave identically.
                    Case cRecordset.eDatabase.eLocalDB
                        If Not m_ObjFullDataReader Is Nothing Then
                            Try
                                If Not m_ObjFullDataReader(szField) Is Convert.DBNull Then
                                    Valu = m_ObjFullDataReader(szField)
                                Else
                                    Return 0
                                End If

                            Catch ex As Exception
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " + ex.Message + " Table = " + Me.TableName)
                            End Try
                            Return Valu
                        End If

                    Case cRecordset.eDatabase.eSQLServerFull

                        If Not m_ObjFullDataReader Is Nothing Then
                            Try
                                If Not m_ObjFullDataReader(szField) Is Convert.DBNull Then
                                    Valu = m_ObjFullDataReader(szField)
                                Else
                                    Return 0
                                End If

                            Catch ex As Exception
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " + ex.Message + " Table = " + Me.TableName)
                            End Try
                            Return Valu
                        End If


                    ' The Access case has no DBNull test. A NULL column makes the conversion
                    ' throw, which is caught and logged, and 0 is returned. Other branches return
                    ' 0 for NULL without logging.
                    Case cRecordset.eDatabase.eAccess
                        If Not m_ODBC_Dr Is Nothing Then
                            Try
                                Valu = m_ODBC_Dr(szField)
                            Catch ex As Exception
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " + ex.Message + " Table = " + Me.TableName)
                            End Try
                            Return Valu
                        End If


                End Select
            End If

            Return Valu


        End Get
    End Property

    ''' <summary>
    ''' Same lookup order and defaults as GetLongValue, but narrowed to Integer. A stored value
    ''' outside the Integer range throws an OverflowException, which is caught and logged, and 0 is
    ''' returned.
    ''' </summary>
    Public ReadOnly Property GetIntegerValue(ByVal szField As String) As Integer
        Get
            Dim Valu As Integer


            If Not m_drow Is Nothing Then
                Try
                    If Not m_drow(szField) Is Convert.DBNull Then
                        Valu = m_drow(szField)
                    Else
                        Return 0
                    End If
                Catch ex As Exception
                    cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " + ex.Message + " Table = " + Me.TableName)
                End Try
            Else
                Select Case m_eDatabase
                    Case cRecordset.eDatabase.eSqlCompact
                        If Not m_ObjCompactDataReader Is Nothing Then
                            Try
                                If Not m_ObjCompactDataReader(szField) Is Convert.DBNull Then
                                    Valu = m_ObjCompactDataReader(szField)
                                Else
                                    Return 0
                                End If

                            Catch ex As Exception
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " + ex.Message + " Table = " + Me.TableName)
                            End Try
                            Return Valu
                        End If

                    Case cRecordset.eDatabase.eLocalDB
                        If Not m_ObjFullDataReader Is Nothing Then
                            Try
                                If Not m_ObjFullDataReader(szField) Is Convert.DBNull Then
                                    Valu = m_ObjFullDataReader(szField)
                                Else
                                    Return 0
                                End If

                            Catch ex As Exception
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " + ex.Message + " Table = " + Me.TableName)
                            End Try
                            Return Valu
                        End If

                    Case cRecordset.eDatabase.eSQLServerFull
                        If Not m_ObjFullDataReader Is Nothing Then
                            Try

                                If Not m_ObjFullDataReader(szField) Is Convert.DBNull Then
                                    Valu = m_ObjFullDataReader(szField)
                                Else
                                    Return 0
                                End If

                            Catch ex As Exception
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " + ex.Message + " Table = " + Me.TableName)
                            End Try
                            Return Valu
                        End If


                    ' As with GetLongValue, a NULL here reaches the conversion, is logged as an
                    ' exception, and is returned as 0.
                    Case cRecordset.eDatabase.eAccess
                        If Not m_ODBC_Dr Is Nothing Then
                            Try
                                Valu = m_ODBC_Dr(szField)
                            Catch ex As Exception
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " + ex.Message + " Table = " + Me.TableName)
                            End Try
                            Return Valu
                        End If


                End Select
            End If


            Return Valu


        End Get
    End Property


    ''' <summary>
    ''' Same lookup order as the other getters, with explicit CDbl in the reader branches. Valu
    ''' starts at 0, so every failure path returns 0.
    ''' </summary>
    Public ReadOnly Property GetDoubleValue(ByVal szField As String) As Double
        Get

            Dim Valu As Double = 0

            If Not m_drow Is Nothing Then
                Try
                    If Not m_drow(szField) Is Convert.DBNull Then
                        Valu = m_drow(szField)
                    Else
                        Return 0
                    End If
                Catch ex As Exception
                    cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " + ex.Message + " Table = " + Me.TableName)
                End Try
            Else
                Select Case m_eDatabase


                    Case cRecordset.eDatabase.eSqlCompact
                        If Not m_ObjCompactDataReader Is Nothing Then
                            ' In this branch the DBNull test sits outside the Try, so only the
                            ' conversion is guarded. An exception from looking up szField itself
                            ' reaches the caller instead of being logged.
                            If Not m_ObjCompactDataReader(szField) Is Convert.DBNull Then
                                Try
                                    Valu = CDbl(m_ObjCompactDataReader(szField))
                                Catch ex As Exception
                                    cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " + ex.Message + " Table = " + Me.TableName)
                                End Try
                            Else
                                Return 0
                            End If
                            Return Valu
                        End If

                    Case cRecordset.eDatabase.eLocalDB
                        If Not m_ObjFullDataReader Is Nothing Then
                            Try
                                If Not m_ObjFullDataReader(szField) Is Convert.DBNull Then
                                    Valu = CDbl(m_ObjFullDataReader(szField))
                                Else
                                    Return 0
                                End If

                            Catch ex As Exception
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " + ex.Message + " Table = " + Me.TableName)
                            End Try
                            Return Valu
                        End If

                    Case cRecordset.eDatabase.eSQLServerFull
                        If Not m_ObjFullDataReader Is Nothing Then
                            Try

                                If Not m_ObjFullDataReader(szField) Is Convert.DBNull Then
                                    Valu = CDbl(m_ObjFullDataReader(szField))
                                Else
                                    Return 0
                                End If

                            Catch ex As Exception
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " + ex.Message + " Table = " + Me.TableName)
                            End Try
                            Return Valu
                        End If

                    Case cRecordset.eDatabase.eAccess
                        If Not m_ODBC_Dr Is Nothing Then
                            Try
                                ' A NULL column makes CDbl throw here; the exception is logged and
                                ' 0 is returned.
                                Valu = CDbl(m_ODBC_Dr.Item(szField))
                            Catch ex As Exception
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " + ex.Message + " Table = " + Me.TableName)
                            End Try
                            Return Valu
                        End If


                End Select
            End If

            Return Valu

        End Get
    End Property
    ''' <summary>
    ''' Returns the latest value of szField as a date. The date 1900-01-01 is returned when the
    ''' connection fails, no row matches, the MAX is NULL, or the conversion fails, so callers
    ''' should treat that date as "no value".
    ''' </summary>
    Public Function MaxTime(ByVal szField As String, ByVal szWhereClause As String) As DateTime
        Dim dtMax As DateTime = New DateTime(1900, 1, 1)
        Dim szSQL As String = "Select MAX(" + szField + ") From " + Me.TableName

        If szWhereClause <> String.Empty Then
            szSQL = szSQL + " WHERE " + szWhereClause
        End If

        If Me.OpenConnection(Nothing) = False Then
            Return dtMax
        End If

        Select Case m_eDatabase

            Case cRecordset.eDatabase.eSqlCompact

                Dim obj_Command As New SqlServerCe.SqlCeCommand(szSQL, m_ObjCompactConnection)

                Dim dr As SqlServerCe.SqlCeDataReader

                Try
                    dr = obj_Command.ExecuteReader
                Catch ex As Exception

                    cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " + ex.Message + " Table = " + Me.TableName)
                    dr = Nothing

                End Try

                If Not dr Is Nothing Then
                    Dim bOK As Boolean

                    Try
                        bOK = dr.Read
                    Catch ex As Exception
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " + ex.Message + " Table = " + Me.TableName)
                        bOK = False
                    End Try

                    If bOK Then
                        ' The empty Then branch leaves dtMax at the 1900-01-01 default when MAX
                        ' yields NULL.
                        If dr.GetValue(0) Is System.DBNull.Value Then
                        Else
                            Try
                                ' CDate accepts date values and date-like strings; anything else
                                ' throws, is logged, and leaves the default date.
                                dtMax = CDate(dr.GetValue(0))
                            Catch ex As Exception
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " + ex.Message + " Table = " + Me.TableName)
                            End Try
                        End If
                    End If

                    DisposeCEDataReader(dr)
                End If
                DisposeCESQLCommand(obj_Command)

            ' In the LocalDB and full SQL Server branches, conversion failures are swallowed
            ' without a log entry, unlike the Compact and ODBC branches.
            Case cRecordset.eDatabase.eLocalDB
                Dim objValu As Object = GetDatabaseValue(szSQL)

                If Not IsNothing(objValu) Then
                    Try
                        dtMax = CDate(objValu)
                    Catch ex As Exception

                    End Try
                End If

            Case cRecordset.eDatabase.eSQLServerFull
                Dim objValu As Object = GetDatabaseValue(szSQL)

                If Not IsNothing(objValu) Then
                    Try
                        dtMax = CDate(objValu)
                    Catch ex As Exception

                    End Try
                End If


            ' The Access branch follows the same read-then-dispose sequence as the Compact branch,
            ' using ODBC types.
            Case cRecordset.eDatabase.eAccess
                Dim dr As OdbcDataReader

                Dim obj_Command As New OdbcCommand(szSQL, m_ODBC_Connection)

                Try
                    dr = obj_Command.ExecuteReader
                Catch ex As Exception
                    cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " + ex.Message + " Table = " + Me.TableName)
                    dr = Nothing
                End Try

                If Not dr Is Nothing Then
                    Dim bOK As Boolean

                    Try
                        bOK = dr.Read
                    Catch ex As Exception
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " + ex.Message + " Table = " + Me.TableName)
                        bOK = False
                    End Try

                    If bOK Then
                        If dr.GetValue(0) Is System.DBNull.Value Then
                        Else
                            Try
                                dtMax = CDate(dr.GetValue(0))
                            Catch ex As Exception
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " + ex.Message + " Table = " + Me.TableName)
                            End Try

                        End If
                    End If

                    DisposeODBCDataReader(dr)

                End If
                DisposeODBCSQLCommand(obj_Command)

        End Select

        Return dtMax
    End Function

    ''' <summary>
    ''' Returns one more than the highest value of szField among rows matching szWhereClause.
    ''' Example: a maximum of 41 gives 42, and no matching rows (MAX is NULL) gives 1. A failed
    ''' OpenConnection returns 0 early, skipping the increment, which is the only way this method
    ''' returns 0. Being Overridable, derived classes may supply their own numbering.
    ''' </summary>
    Public Overridable Function NextNo(ByVal szField As String, ByVal szWhereClause As String) As Long
        Dim Tot As Long = 0
        Dim szSQL As String = "Select MAX(" + szField + ") From " + Me.TableName

        If szWhereClause <> String.Empty Then
            szSQL = szSQL + " WHERE " + szWhereClause
        End If

        If Me.OpenConnection(Nothing) = False Then
            Return 0
        End If

        Select Case m_eDatabase


            Case cRecordset.eDatabase.eSqlCompact

                Dim dr As SqlCeDataReader
                Dim obj_Command As New SqlServerCe.SqlCeCommand(szSQL, m_ObjCompactConnection)

                Try
                    dr = obj_Command.ExecuteReader
                Catch ex As Exception
                    cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " + ex.Message + " Table = " + Me.TableName)
                    dr = Nothing
                End Try

                If Not dr Is Nothing Then
                    Dim bOK As Boolean

                    Try
                        bOK = dr.Read
                    Catch ex As Exception
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " + ex.Message + " Table = " + Me.TableName)
                        bOK = False
                    End Try

                    If bOK Then
                        If dr.GetValue(0) Is System.DBNull.Value Then
                            Tot = 0
                        Else
                            ' The Object is converted implicitly to Long, rounding any fraction. A
                            ' maximum of 7.5 becomes 8, so the method returns 9.
                            Tot = dr.GetValue(0)
                        End If

                    End If

                    DisposeCEDataReader(dr)
                End If


                DisposeCESQLCommand(obj_Command)

            Case cRecordset.eDatabase.eLocalDB
                Dim objValu As Object = GetDatabaseValue(szSQL)
                If Not IsNothing(objValu) Then
                    Try
                        ' A failed CLng is swallowed and leaves Tot at 0, so the method returns 1.
                        Tot = CLng(objValu)
                    Catch ex As Exception

                    End Try
                Else
                    Tot = 0
                End If

            Case cRecordset.eDatabase.eSQLServerFull
                Dim objValu As Object = GetDatabaseValue(szSQL)
                If Not IsNothing(objValu) Then
                    Try
                        Tot = CLng(objValu)
                    Catch ex As Exception

                    End Try
                Else
                    Tot = 0
                End If
            ' The Access branch reads the maximum through the ODBC connection with the same
            ' NULL-to-0 rule as the Compact branch.
            Case cRecordset.eDatabase.eAccess
                Dim dr As OdbcDataReader

                Dim obj_Command As New OdbcCommand(szSQL, m_ODBC_Connection)

                Try
                    dr = obj_Command.ExecuteReader
                Catch ex As Exception
                    cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " + ex.Message + " Table = " + Me.TableName)
                    dr = Nothing
                End Try

                If Not dr Is Nothing Then
                    Dim bOK As Boolean

                    Try
                        bOK = dr.Read
                    Catch ex As Exception
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " + ex.Message + " Table = " + Me.TableName)
                        bOK = False
                    End Try


                    If bOK Then
                        If dr.GetValue(0) Is System.DBNull.Value Then
                            Tot = 0
                        Else
                            Tot = dr.GetValue(0)
                        End If
                    End If


                    DisposeODBCDataReader(dr)

                End If

                DisposeODBCSQLCommand(obj_Command)

        End Select

        ' The increment applies after every branch, including failed executes or reads. Those
        ' failures yield 1, not 0, and so cannot be told apart from an empty table.
        Return Tot + 1

    End Function

End Class
