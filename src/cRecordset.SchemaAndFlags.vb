' Builds and reconciles the schema of the table a recordset is bound to, and packs up to sixteen
' Boolean flags into a Long. GetColumnType picks a type name for the current m_eDatabase.
' FormatCol wraps that name into a "name TYPE(size)" column fragment, and CreateTable and
' CheckColumns feed those fragments into CREATE TABLE and ALTER TABLE statements run through
' Execute. CreateIndex and DropIndex name each index by its position in IndexInfo, so both must
' see the same order. Find opens rows through the shared SelectString and m_szOrderBy, and
' ClerkHasPin walks them with EOF and MoveNext, while the flag helpers treat flag 1 as the lowest
' bit of a 16-bit value.
Option Explicit On

Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports CustomControl
Imports System.Data.DataRowState
Imports System.Text
Imports Newtonsoft.Json
Imports System.Web.UI
Imports System.Data.OleDb
Imports System.Threading


Partial Public Class cRecordset

#Region "private Variables"

#End Region

    ''' <summary>
    ''' Maps a field type to a SQL type name for the database kind held in m_eDatabase; lPlaces
    ''' changes only the Float result. Database kinds not listed under KeyField, DateTime,
    ''' SmallDateTime or nVarCharField leave the result as the empty string, and a field type not
    ''' listed at all becomes VARCHAR.
    ''' </summary>
    Public Function GetColumnType(ByVal lType As cFieldInfo.enumdbFieldType, ByVal lPlaces As Long) As String

        Dim szReturnValue As String

        szReturnValue = String.Empty

        Select Case lType

            ' Key columns are 64-bit identities seeded at 1 on the SQL Server kinds, with SQL
            ' Compact getting a primary key without CLUSTERED and Access using its own
            ' AUTOINCREMENT type.
            Case cFieldInfo.enumdbFieldType.KeyField

                Select Case m_eDatabase

                    Case eDatabase.eSqlCompact

                        szReturnValue = "BIGINT IDENTITY(1,1) PRIMARY KEY "

                    Case eDatabase.eLocalDB

                        szReturnValue = "BIGINT IDENTITY(1,1) PRIMARY KEY CLUSTERED"

                    Case eDatabase.eSQLServerFull

                        szReturnValue = "BIGINT IDENTITY(1,1) PRIMARY KEY CLUSTERED"

                    Case eDatabase.eAccess

                        szReturnValue = "AUTOINCREMENT"

                End Select


            Case cFieldInfo.enumdbFieldType.NumericField
                ' Both branches give NUMERIC; precision and scale are appended by FormatCol, not
                ' here.
                If lPlaces = 0 Then
                    szReturnValue = "NUMERIC"
                Else
                    szReturnValue = "NUMERIC"
                End If

            ' A Float with no decimal places is stored as an integer: lPlaces 0 gives INT, while
            ' lPlaces 2 gives FLOAT.
            Case cFieldInfo.enumdbFieldType.Float
                If lPlaces = 0 Then
                    szReturnValue = "INT"
                Else
                    szReturnValue = "FLOAT"
                End If

            Case cFieldInfo.enumdbFieldType.MoneyField

                ' Decimal places do not change the result here either.
                If lPlaces = 0 Then
                    szReturnValue = "MONEY"
                Else
                    szReturnValue = "MONEY"
                End If

            Case cFieldInfo.enumdbFieldType.StringField

                ' SQL Compact receives the Unicode fixed-length type; every other kind, Access
                ' included, gets CHAR.
                Select Case m_eDatabase

                    Case eDatabase.eSqlCompact

                        szReturnValue = "nCHAR"

                    Case eDatabase.eSQLServerFull

                        szReturnValue = "CHAR"

                    Case eDatabase.eLocalDB

                        szReturnValue = "CHAR"

                    Case Else

                        szReturnValue = "CHAR"

                End Select


            Case cFieldInfo.enumdbFieldType.DateTime

                Select Case m_eDatabase

                    Case eDatabase.eSqlCompact

                        szReturnValue = "DATETIME"

                    Case eDatabase.eSQLServerFull

                        szReturnValue = "DATETIME"

                    Case eDatabase.eLocalDB

                        szReturnValue = "DATETIME"

                    Case eDatabase.eAccess

                        szReturnValue = "DATE"

                End Select

            ' SQL Compact gets DATETIME for this type as well, and Access gets DATE for both date
            ' types.
            Case cFieldInfo.enumdbFieldType.SmallDateTime

                Select Case m_eDatabase
                    Case eDatabase.eSqlCompact

                        szReturnValue = "DATETIME"

                    Case eDatabase.eSQLServerFull

                        szReturnValue = "SMALLDATETIME"

                    Case eDatabase.eLocalDB

                        szReturnValue = "SMALLDATETIME"

                    Case eDatabase.eAccess

                        szReturnValue = "DATE"

                End Select

            Case cFieldInfo.enumdbFieldType.BitField
                szReturnValue = "BIT"

            ' On Access the variable-length Unicode type becomes MEMO, which FormatCol leaves
            ' without a length because sizes are disabled for Access.
            Case cFieldInfo.enumdbFieldType.nVarCharField

                Select Case m_eDatabase
                    Case eDatabase.eSqlCompact

                        szReturnValue = "nVARCHAR"

                    Case eDatabase.eSQLServerFull

                        szReturnValue = "nVARCHAR"

                    Case eDatabase.eLocalDB

                        szReturnValue = "nVARCHAR"

                    Case eDatabase.eAccess

                        szReturnValue = "MEMO"

                End Select

            ' Only SQL Compact switches to the Unicode variant; all other kinds get VARCHAR.
            Case cFieldInfo.enumdbFieldType.VarCharField

                Select Case m_eDatabase

                    Case eDatabase.eSqlCompact

                        szReturnValue = "nVARCHAR"
                    Case Else

                        szReturnValue = "VARCHAR"

                End Select

            Case cFieldInfo.enumdbFieldType.Int
                szReturnValue = "INT"

            Case cFieldInfo.enumdbFieldType.BIGINT
                szReturnValue = "BIGINT"

            Case Else

                szReturnValue = "VARCHAR"

        End Select

        Return szReturnValue

    End Function

    ''' <summary>
    ''' Produces one column definition for CREATE TABLE or ALTER TABLE: the field name, a space, the
    ''' type from GetColumnType and, for some types, a size in brackets. For example, a VarCharField
    ''' named Code with FieldLength 20 gives "Code VARCHAR(20)" on SQL Server and "Code VARCHAR" on
    ''' Access.
    ''' </summary>
    Public Function FormatCol(ByVal objField As cFieldInfo) As String

        Dim szReturnValue As String

        Dim bAllowSize As Boolean = True

        ' On Access the NUMERIC, nVARCHAR and VARCHAR branches drop their size or precision and
        ' fall back to the bare type name.
        Select Case m_eDatabase
            Case eDatabase.eAccess
                bAllowSize = False

        End Select


        Select Case objField.Type

            ' Precision and scale are written only when there are decimal places: FieldLength 10
            ' with DecimalPlaces 2 gives "Amount NUMERIC(10,2)", while DecimalPlaces 0 gives
            ' "Amount NUMERIC".
            Case cFieldInfo.enumdbFieldType.NumericField

                If objField.DecimalPlaces > 0 And bAllowSize = True Then
                    szReturnValue = objField.FieldName & " " & GetColumnType(objField.Type, objField.DecimalPlaces) & "(" & objField.FieldLength & "," & objField.DecimalPlaces & ")"
                Else
                    szReturnValue = objField.FieldName & " " & GetColumnType(objField.Type, objField.DecimalPlaces)
                End If


            ' Both branches produce the same text; the choice between INT and FLOAT is made inside
            ' GetColumnType from DecimalPlaces.
            Case cFieldInfo.enumdbFieldType.Float

                If objField.DecimalPlaces > 0 And bAllowSize = True Then
                    szReturnValue = objField.FieldName & " " & GetColumnType(objField.Type, objField.DecimalPlaces)
                Else
                    szReturnValue = objField.FieldName & " " & GetColumnType(objField.Type, objField.DecimalPlaces)
                End If

            Case cFieldInfo.enumdbFieldType.MoneyField

                ' MONEY has a fixed precision and scale, so it never takes a size.
                If objField.DecimalPlaces > 0 And bAllowSize = True Then
                    szReturnValue = objField.FieldName & " " & GetColumnType(objField.Type, objField.DecimalPlaces)
                Else
                    szReturnValue = objField.FieldName & " " & GetColumnType(objField.Type, objField.DecimalPlaces)
                End If


            Case cFieldInfo.enumdbFieldType.KeyField
                szReturnValue = objField.FieldName & " " & GetColumnType(objField.Type, objField.DecimalPlaces)

            Case cFieldInfo.enumdbFieldType.DateTime
                szReturnValue = objField.FieldName & " " & GetColumnType(objField.Type, objField.DecimalPlaces)

            Case cFieldInfo.enumdbFieldType.SmallDateTime
                szReturnValue = objField.FieldName & " " & GetColumnType(objField.Type, objField.DecimalPlaces)

            Case cFieldInfo.enumdbFieldType.nVarCharField

                If bAllowSize Then

                    szReturnValue = objField.FieldName & " " & GetColumnType(objField.Type, objField.DecimalPlaces) & "(" & objField.FieldLength & ")"

                Else

                    szReturnValue = objField.FieldName & " " & GetColumnType(objField.Type, objField.DecimalPlaces)

                End If

            Case cFieldInfo.enumdbFieldType.BitField
                szReturnValue = objField.FieldName & " " & GetColumnType(objField.Type, objField.DecimalPlaces)

            Case cFieldInfo.enumdbFieldType.VarCharField

                If bAllowSize Then

                    szReturnValue = objField.FieldName & " " & GetColumnType(objField.Type, objField.DecimalPlaces) & "(" & objField.FieldLength & ")"

                Else

                    szReturnValue = objField.FieldName & " " & GetColumnType(objField.Type, objField.DecimalPlaces)

                End If
            Case cFieldInfo.enumdbFieldType.Int

                szReturnValue = objField.FieldName & " " & GetColumnType(objField.Type, objField.DecimalPlaces)

            Case cFieldInfo.enumdbFieldType.BIGINT

                szReturnValue = objField.FieldName & " " & GetColumnType(objField.Type, objField.DecimalPlaces)

            ' StringField and any unlisted type always append FieldLength, on Access too, since
            ' bAllowSize is not consulted here.
            Case cFieldInfo.enumdbFieldType.StringField

                szReturnValue = objField.FieldName & " " & GetColumnType(objField.Type, objField.DecimalPlaces) & "(" & objField.FieldLength & ")"

            Case Else

                szReturnValue = objField.FieldName & " " & GetColumnType(objField.Type, objField.DecimalPlaces) & "(" & objField.FieldLength & ")"

        End Select

        Return szReturnValue

    End Function

    ''' <summary>
    ''' Only a DataTable-backed open reports a real count. While either data reader is set the
    ''' property returns 0, and the readers are checked before m_dt, so they decide the result when
    ''' both are present.
    ''' </summary>
    Public ReadOnly Property RecordCount As Long

        Get


            If m_ObjCompactDataReader Is Nothing = False Then

                Return 0

            ElseIf m_ObjFullDataReader Is Nothing = False Then


                Return 0

            ElseIf m_dt Is Nothing = False Then

                Return m_dt.Rows.Count

            End If

            Return 0


        End Get

    End Property

    ''' <summary>
    ''' Hook that CheckColumns calls with the column name after an ALTER TABLE ADD succeeds; the
    ''' base class does nothing.
    ''' </summary>
    Public Overridable Sub OnNewFieldCreated(ByVal szFieldName As String)

    End Sub


    ''' <summary>
    ''' Brings the live table in line with FieldInfo, comparing names case-insensitively. Actual
    ''' columns missing from FieldInfo are dropped, declared fields missing from the table are added
    ''' as nullable, and string columns whose size differs from FieldLength are altered. The return
    ''' value is the outcome of the last add or alter attempted, so it is False when nothing needed
    ''' changing, when the table cannot be opened or when that last change failed; a class with no
    ''' TableName returns True at once.
    ''' </summary>
    Public Overridable Function CheckColumns(ByVal objLabel As Label) As Boolean

        If TableName = String.Empty Then

            Return True

        End If

        Dim szSQL As String

        Dim I, J As Integer

        Dim colCurrent As New cCollection

        Dim objField As cFieldInfo

        Dim objActualField As cActualFieldInfo

        Dim colFields As cCollection

        Dim bOverallResult As Boolean = False

        colFields = FieldInfo

        colFields.Count()

        colCurrent.Clear()

        ' Querying for ID = 0 reads the column layout without fetching rows and relies on the
        ' table having an ID column. The actual columns are copied out of m_CollFields before
        ' Close so the comparison below can still use them.
        If Open("SELECT * FROM " & TableName & " WHERE ID = 0", False) Then

            If m_CollFields Is Nothing = False Then

                For Each objActualField In m_CollFields.Items

                    colCurrent.AddItem(Nothing, objActualField)

                Next

            End If

            Close()

            Dim bExists As Boolean

            ' First pass: each actual column with no same-named declared field is dropped, and a
            ' failed drop does not affect the result.
            For I = 0 To colCurrent.Count() - 1

                objActualField = colCurrent.Item(I)

                J = -1

                For Each objField In colFields.Items

                    If objActualField.FieldName.ToUpper() = objField.FieldName.ToUpper Then

                        J = I

                        Exit For

                    End If

                Next

                If (J = -1) Then

                    szSQL = "ALTER TABLE " & TableName

                    szSQL += " DROP COLUMN "

                    szSQL += objActualField.FieldName

                    Execute(szSQL, True)


                End If

            Next

            ' Second pass: each declared field is looked up among the actual columns, and J keeps
            ' the matching index for the alter branch below.
            For Each objField In colFields.Items

                J = -1

                For I = 0 To colCurrent.Count() - 1

                    objActualField = colCurrent.Item(I)

                    If objActualField.FieldName.ToUpper() = objField.FieldName.ToUpper() Then

                        J = I

                        Exit For

                    End If

                Next

                If J = -1 Then

                    szSQL = "ALTER TABLE " & TableName

                    szSQL += " ADD "

                    szSQL += FormatCol(objField)

                    ' New columns are added as NULL, so the ALTER can succeed on a table that
                    ' already holds rows.
                    szSQL += " NULL"

                    If Execute(szSQL, True) = False Then

                        bOverallResult = False

                    Else

                        OnNewFieldCreated(objField.FieldName)

                        bOverallResult = True

                    End If

                Else

                    objActualField = colCurrent.Item(J)

                    ' Only string columns are size-checked, by comparing the reported FieldSize
                    ' with the declared FieldLength; columns of other types are left as they are.
                    If objActualField.DataType Is GetType(String) = True Then

                        If objActualField.FieldSize <> objField.FieldLength Then

                            szSQL = "ALTER TABLE " & TableName

                            szSQL += " ALTER COLUMN "

                            szSQL += FormatCol(objField)

                            bExists = Execute(szSQL, True)

                            If bExists = False Then

                                bOverallResult = False

                                ' When the alter fails because existing text cannot be converted
                                ' to numeric, the column is dropped and re-added with the declared
                                ' definition, so its stored values are lost. The results of those
                                ' two statements are not checked, and bOverallResult stays False.
                                If GetLastError().Description Is Nothing = False Then
                                    If GetLastError.Description.IndexOf("Error converting data type nvarchar to numeric") > -1 Then
                                        szSQL = "ALTER TABLE " & TableName

                                        szSQL += " DROP COLUMN "

                                        szSQL += objField.FieldName

                                        Execute(szSQL, True)

                                        szSQL = "ALTER TABLE " & TableName

                                        szSQL += " ADD "

                                        szSQL += FormatCol(objField)

                                        szSQL += " NULL"

                                        Execute(szSQL, True)
                                    End If
                                    If GetLastError.Description.IndexOf("Error converting data type varchar to numeric") > -1 Then
                                        szSQL = "ALTER TABLE " & TableName

                                        szSQL += " DROP COLUMN "

                                        szSQL += objField.FieldName

                                        Execute(szSQL, True)

                                        szSQL = "ALTER TABLE " & TableName

                                        szSQL += " ADD "

                                        szSQL += FormatCol(objField)

                                        szSQL += " NULL"

                                        Execute(szSQL, True)

                                    End If

                                End If

                            Else

                                bOverallResult = True

                            End If

                        End If

                    End If

                End If

            Next

        Else

            ' On an open failure, the reason is shown on the supplied label and the thread pauses
            ' for one second before the method returns False.
            UpdateControlText(objLabel, "Error Opening Table " & TableName & " " & GetLastError().Description)

            Thread.Sleep(1000)

        End If

        colCurrent.Clear()
        colCurrent = Nothing

        Return bOverallResult


    End Function

    ''' <summary>
    ''' Creates every index that IndexInfo describes, naming each one TableName_INDEX followed by
    ''' its position. For example, a unique index at position 0 on table Clerk with fields ClerkID
    ''' and Name becomes "CREATE UNIQUE NONCLUSTERED INDEX Clerk_INDEX0 ON Clerk (ClerkID,Name)"
    ''' outside Access. The result reflects only the last index attempted; a Nothing or empty list
    ''' counts as success, and an empty TableName returns False.
    ''' </summary>
    Public Function CreateIndex() As Boolean

        If TableName.Length = 0 Then

            Return False

        End If

        Dim bResult As Boolean = False

        Dim colIndexes As cCollection = IndexInfo()

        If colIndexes Is Nothing = False Then

            If colIndexes.Count > 0 Then

                For I As Integer = 0 To colIndexes.Count() - 1

                    Dim rec As cIndexRec = CType(colIndexes.Item(I), cIndexRec)


                    Dim szFields As String = String.Empty

                    ' Joins the index's field names with commas, leaving no trailing comma.
                    For J As Integer = 0 To rec.m_arrFields.Length - 1

                        szFields &= rec.m_arrFields(J)

                        If J <> rec.m_arrFields.Length - 1 Then

                            szFields &= ","

                        End If

                    Next

                    Dim sCommand As String = String.Empty

                    If rec.m_bUnique = True Then

                        sCommand = "CREATE UNIQUE NONCLUSTERED INDEX "
                        ' Access has no NONCLUSTERED keyword.
                        If m_eDatabase = eDatabase.eAccess Then sCommand = "CREATE UNIQUE INDEX "

                    Else

                        sCommand = "CREATE INDEX "

                    End If


                    ' The name depends only on list position, so reordering IndexInfo changes
                    ' which name each index receives and which index DropIndex later removes.
                    sCommand &= TableName & "_INDEX" & I

                    sCommand &= " ON "

                    sCommand &= TableName

                    sCommand &= " ("

                    sCommand &= szFields

                    sCommand &= ")"

                    If Execute(sCommand, True) = True Then


                        bResult = True

                    Else

                        ' A failure carrying this one error code in m_Error is counted as success,
                        ' the same way DropIndex treats it. Any other code sets the result to
                        ' False, unless a later index in the loop succeeds.
                        If m_Error.ErrorCode = -2146232060 Then

                            bResult = True

                        Else


                            bResult = False

                        End If

                    End If


                Next


            Else

                bResult = True

            End If

        Else

            bResult = True

        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Drops indexes by the same TableName_INDEX plus position names that CreateIndex builds,
    ''' running one DROP INDEX ... ON statement per entry. A Nothing collection returns True, but an
    ''' empty one returns False because the loop never sets bResult; otherwise the result reflects
    ''' the last drop.
    ''' </summary>
    Public Function DropIndex() As Boolean

        Dim I As Integer = 0

        Dim bResult As Boolean = False

        Dim szSQL As String = String.Empty

        ' IndexInfo is read before the table-name check, so it runs even when the method then
        ' returns False.
        Dim colIndexes As cCollection = IndexInfo()

        If TableName.Length = 0 Then

            Return False

        End If

        If colIndexes Is Nothing Then

            Return True

        End If

        Dim rec() As String = Nothing

        Dim szFields As String = String.Empty
        If colIndexes Is Nothing Then

            colIndexes = New cCollection

        End If


        For I = 0 To colIndexes.Count() - 1

            rec = CType(CType(colIndexes.Item(I), cIndexRec).m_arrFields, String())

            szFields = String.Empty

            For J As Integer = 0 To rec.Length - 1

                szFields &= rec(J)

                If J <> rec.Length - 1 Then

                    szFields &= ","

                End If

            Next


            ' Example: position 1 on table Clerk gives "DROP INDEX Clerk_INDEX1 ON Clerk".
            szSQL = "DROP INDEX "
            szSQL &= TableName & "_INDEX" & I

            szSQL &= " ON "
            szSQL &= TableName


            If Execute(szSQL, True) = True Then

                bResult = True

            Else

                If m_Error.ErrorCode = -2146232060 Then

                    bResult = True

                Else

                    bResult = False

                End If

            End If


        Next


        Return bResult

    End Function

    ''' <summary>
    ''' Returns the Execute result of DROP TABLE, or False without running anything when TableName
    ''' is empty.
    ''' </summary>
    Public Overridable Function DropTable() As Boolean

        If TableName.Length > 0 Then

            DropTable = Execute("DROP TABLE " & TableName, True)

            ' Removing the name from m_arrExistingTables keeps that list from still listing the
            ' dropped table.
            If m_arrExistingTables Is Nothing = False Then

                If m_arrExistingTables.Contains(TableName) = True Then



                    m_arrExistingTables.Remove(TableName)


                End If

            End If

        End If

    End Function

    ''' <summary>
    ''' Returns eClassDoesNotSupportTables when there is no TableName and eTableAlreadyExists when
    ''' TableExists reports the table; neither case runs any DDL. Otherwise it joins one FormatCol
    ''' fragment per FieldInfo entry into a single CREATE TABLE, and on success builds the indexes
    ''' and clears the error text.
    ''' </summary>
    Public Overridable Function CreateTable() As eCreateTableResult

        Dim objStringBuilder As New StringBuilder

        Dim szCol As String

        Dim objzzField As cFieldInfo

        Dim szSQL As String = String.Empty

        Dim colFields As cCollection

        Dim lReturnValue As eCreateTableResult
        lReturnValue = eCreateTableResult.eTableAlreadyExists

        If TableName = String.Empty Then

            lReturnValue = eCreateTableResult.eClassDoesNotSupportTables

            Return lReturnValue

        End If

        If TableExists() Then

            lReturnValue = eCreateTableResult.eTableAlreadyExists

            Return lReturnValue

        Else

            colFields = FieldInfo()

            objStringBuilder.Append("CREATE TABLE ")

            objStringBuilder.Append(TableName)

            objStringBuilder.Append(" (")

            For I As Integer = 0 To colFields.Count() - 1

                objzzField = CType(colFields.Item(I), cFieldInfo)

                szCol = FormatCol(objzzField)

                objStringBuilder.Append(szCol)

                ' On Access every column except the key gets an explicit NULL, so a key ID and a
                ' VarCharField Name give "CREATE TABLE Clerk (ID AUTOINCREMENT,Name VARCHAR
                ' NULL)"; other databases get no nullability clause here.
                If objzzField.Type <> cFieldInfo.enumdbFieldType.KeyField Then

                    If m_eDatabase = eDatabase.eAccess Then

                        objStringBuilder.Append(" NULL")

                    End If

                End If

                ' A comma goes between fragments but not after the last one.
                If I <> colFields.Count() - 1 Then

                    objStringBuilder.Append(",")

                End If

            Next

            objStringBuilder.Append(")")

            If Execute(objStringBuilder.ToString(), True) Then

                lReturnValue = eCreateTableResult.eTableCreated

                ' The CreateIndex result is not checked, so the table is reported as created even
                ' if an index fails, and m_Error.Description is cleared afterwards.
                CreateIndex()

                m_Error.Description = String.Empty

            Else

                lReturnValue = eCreateTableResult.eErrorCreatingTable

            End If

            Return lReturnValue

        End If


    End Function

    ''' <summary>
    ''' Exposes m_FieldCount through a property typed as String.
    ''' </summary>
    Public ReadOnly Property FieldCount As String
        Get
            Return m_FieldCount
        End Get
    End Property


    ''' <summary>
    ''' Find returns Not EOF, and ClerkHasPin loops until this turns True.
    ''' </summary>
    Public ReadOnly Property EOF() As Boolean
        Get
            EOF = mEOF
        End Get
    End Property
    
    Public ReadOnly Property BOF() As Boolean
        Get
            BOF = mBOF
        End Get
    End Property

    ''' <summary>
    ''' Packs sixteen optional flags into one Long, with flg01 as the lowest bit and flg16 as the
    ''' highest. It writes a 16-character binary string from flg16 down to flg01 and parses it in
    ''' base 2. For example, flg01 and flg03 True give "0000000000000101", which is 5; all flags
    ''' False give 0, and the largest result is 65535.
    ''' </summary>
    Public Shared Function ConvertFlagToDecimal(Optional ByVal flg01 As Boolean = False,
                                                Optional ByVal flg02 As Boolean = False,
                                                Optional ByVal flg03 As Boolean = False,
                                                Optional ByVal flg04 As Boolean = False,
                                                Optional ByVal flg05 As Boolean = False,
                                                Optional ByVal flg06 As Boolean = False,
                                                Optional ByVal flg07 As Boolean = False,
                                                Optional ByVal flg08 As Boolean = False,
                                                Optional ByVal flg09 As Boolean = False,
                                                Optional ByVal flg10 As Boolean = False,
                                                Optional ByVal flg11 As Boolean = False,
                                                Optional ByVal flg12 As Boolean = False,
                                                Optional ByVal flg13 As Boolean = False,
                                                Optional ByVal flg14 As Boolean = False,
                                                Optional ByVal flg15 As Boolean = False,
                                                Optional ByVal flg16 As Boolean = False) As Long

        Dim strBit As String = String.Empty

        If flg16 Then
            strBit &= "1"
        Else
            strBit &= "0"
        End If

        If flg15 Then
            strBit &= "1"
        Else
            strBit &= "0"
        End If

        If flg14 Then
            strBit &= "1"
        Else
            strBit &= "0"
        End If
        If flg13 Then
            strBit &= "1"
        Else
            strBit &= "0"
        End If

        If flg12 Then
            strBit &= "1"
        Else
            strBit &= "0"
        End If

        If flg11 Then
            strBit &= "1"
        Else
            strBit &= "0"
        End If

        If flg10 Then
            strBit &= "1"
        Else
            strBit &= "0"
        End If
        If flg09 Then
            strBit &= "1"
        Else
            strBit &= "0"
        End If

        If flg08 Then
            strBit &= "1"
        Else
            strBit &= "0"
        End If

        If flg07 Then
            strBit &= "1"
        Else
            strBit &= "0"
        End If

        If flg06 Then
            strBit &= "1"
        Else
            strBit &= "0"
        End If
        If flg05 Then
            strBit &= "1"
        Else
            strBit &= "0"
        End If

        If flg04 Then
            strBit &= "1"
        Else
            strBit &= "0"
        End If

        If flg03 Then
            strBit &= "1"
        Else
            strBit &= "0"
        End If

        If flg02 Then
            strBit &= "1"
        Else
            strBit &= "0"
        End If
        If flg01 Then
            strBit &= "1"
        Else
            strBit &= "0"
        End If

        Return Convert.ToInt64(strBit, 2)


    End Function

    ''' <summary>
    ''' Tests bit iBit, counted from 1 at the lowest bit, to match the flag numbering of
    ''' ConvertFlagToDecimal. The binary text is padded to 16 digits and then reversed so that
    ''' character iBit is that bit. For example, 5 becomes "0000000000000101", reversed to
    ''' "1010000000000000", so iBit 3 is True and iBit 2 is False.
    ''' </summary>
    Public Shared ReadOnly Property BitSelected(ByVal lFlagValue As Long, ByVal iBit As Integer) As Boolean


        Get

            Dim strBit As String = Convert.ToString(lFlagValue, 2)

            strBit = strBit.PadLeft(16, "0")

            Dim strBit2 As String = String.Empty

            Dim I As Integer

            For I = strBit.Length To 1 Step -1

                strBit2 &= Mid(strBit, I, 1)

            Next

            ' An iBit of 0 or below returns False, and an iBit past the end of the string makes
            ' Mid return an empty string, which also gives False.
            If iBit > 0 Then

                If Mid(strBit2, iBit, 1) = "1" Then

                    Return True

                Else

                    Return False

                End If

            Else

                Return False

            End If

        End Get

    End Property

    ''' <summary>
    ''' Sets or clears bit iBit, counted from 1 at the lowest bit, and writes the result back into
    ''' lFlagValue. For example, 5 with iBit 2 set True turns "0000000000000101" into
    ''' "0000000000000111" by changing index 14, which gives 7.
    ''' </summary>
    Public Shared Sub SetBit(ByRef lFlagValue As Long, ByVal iBit As Integer, ByVal bVal As Boolean)

        Dim strVal As String

        If bVal = True Then

            strVal = "1"

        Else

            strVal = "0"

        End If

        Dim strBit As String = Convert.ToString(lFlagValue, 2)

        strBit = strBit.PadLeft(16, "0")

        Dim arrChar As Char() = strBit.ToCharArray()

        ' Index 16 - iBit points at bit iBit only while the binary text is exactly 16 characters
        ' long. That requires lFlagValue below 65536 and iBit from 1 to 16; an iBit of 0 or above
        ' 16 falls outside the array.
        arrChar(16 - iBit) = CChar(strVal)

        strBit = String.Empty

        For Each szChar As Char In arrChar

            strBit &= szChar

        Next

        lFlagValue = Convert.ToInt64(strBit, 2)

    End Sub

    ''' <summary>
    ''' Unpacks lFlagValue into the ByRef flags with the numbering of ConvertFlagToDecimal,
    ''' reversing that function: 5 sets flg01 and flg03 True and all the others False. Every passed
    ''' flag is assigned, whatever value it held before the call.
    ''' </summary>
    Public Shared Sub ConvertDecimalToFlag(ByVal lFlagValue As Long,
                                                Optional ByRef flg01 As Boolean = False,
                                                Optional ByRef flg02 As Boolean = False,
                                                Optional ByRef flg03 As Boolean = False,
                                                Optional ByRef flg04 As Boolean = False,
                                                Optional ByRef flg05 As Boolean = False,
                                                Optional ByRef flg06 As Boolean = False,
                                                Optional ByRef flg07 As Boolean = False,
                                                Optional ByRef flg08 As Boolean = False,
                                                Optional ByRef flg09 As Boolean = False,
                                                Optional ByRef flg10 As Boolean = False,
                                                Optional ByRef flg11 As Boolean = False,
                                                Optional ByRef flg12 As Boolean = False,
                                                Optional ByRef flg13 As Boolean = False,
                                                Optional ByRef flg14 As Boolean = False,
                                                Optional ByRef flg15 As Boolean = False,
                                                Optional ByRef flg16 As Boolean = False)

        Dim strBit As String = String.Empty

        Try

            strBit = Convert.ToString(lFlagValue, 2)

        Catch ex As Exception

            strBit = String.Empty

        End Try

        ' Padding to 16 digits makes the fixed indexes below valid. arrChar(0) is the highest of
        ' the sixteen bits and arrChar(15) the lowest, which holds only for values below 65536.
        If strBit.Length < 16 Then

            strBit = strBit.PadLeft(16, "0")

        End If

        Dim arrChar As Char() = strBit.ToCharArray()

        If arrChar(0) = "1" Then

            flg16 = True

        Else

            flg16 = False

        End If



        If arrChar(1) = "1" Then

            flg15 = True

        Else

            flg15 = False

        End If

        If arrChar(2) = "1" Then

            flg14 = True

        Else

            flg14 = False

        End If
        If arrChar(3) = "1" Then

            flg13 = True

        Else

            flg13 = False

        End If

        If arrChar(4) = "1" Then

            flg12 = True

        Else

            flg12 = False

        End If

        If arrChar(5) = "1" Then

            flg11 = True

        Else

            flg11 = False

        End If

        If arrChar(6) = "1" Then

            flg10 = True

        Else

            flg10 = False

        End If
        If arrChar(7) = "1" Then

            flg09 = True

        Else

            flg09 = False

        End If

        If arrChar(8) = "1" Then

            flg08 = True

        Else

            flg08 = False

        End If

        If arrChar(9) = "1" Then

            flg07 = True

        Else

            flg07 = False

        End If

        If arrChar(10) = "1" Then

            flg06 = True

        Else

            flg06 = False

        End If
        If arrChar(11) = "1" Then

            flg05 = True

        Else

            flg05 = False

        End If

        If arrChar(12) = "1" Then

            flg04 = True

        Else

            flg04 = False

        End If

        If arrChar(13) = "1" Then

            flg03 = True

        Else

            flg03 = False

        End If

        If arrChar(14) = "1" Then

            flg02 = True

        Else

            flg02 = False

        End If
        If arrChar(15) = "1" Then

            flg01 = True

        Else

            flg01 = False

        End If


    End Sub

    ''' <summary>
    ''' Overridable hook whose base body is empty.
    ''' </summary>
    Public Overridable Sub InitStaticEntrys()

    End Sub

    ''' <summary>
    ''' Overridable hook whose base body is empty.
    ''' </summary>
    Public Overridable Sub NewTableCreated()

    End Sub

    ''' <summary>
    ''' The base version prints nothing and returns False.
    ''' </summary>
    Public Overridable Function PrintProgram(ByVal objReportView As ReportView,
                                             ByVal objProg As cProgInfo,
                                              ByVal objThisEcr As cECRRec) As Boolean

        PrintProgram = False

    End Function


    ''' <summary>
    ''' The base version ignores szAppPath and does nothing.
    ''' </summary>
    Public Overridable Sub CleanUpRecords(ByVal szAppPath As String)

    End Sub

    ''' <summary>
    ''' The base version ignores szAppPath and does nothing.
    ''' </summary>
    Public Overridable Sub OnAfterRestore(ByVal szAppPath As String)

    End Sub

    ''' <summary>
    ''' Scans every row of the table for another clerk whose nonzero SignOnCode equals
    ''' lCheckPinCode, skipping the rows of lSelectedClerk. It returns the first such positive
    ''' ClerkID, or -1 when none is found, and closes the recordset before returning.
    ''' </summary>
    Public Function ClerkHasPin(ByVal lSelectedClerk As Long, ByVal lCheckPinCode As Long) As Long

        Dim lClerkID As Long = -1

        Find(String.Empty, False)

        While EOF <> True

            If LongValue("ClerkID") <> lSelectedClerk Then

                Dim lSignOnCode As Long

                lSignOnCode = LongValue("SignOnCode")

                ' A zero sign-on code never matches, so clerks without a code are not reported
                ' even when lCheckPinCode is 0.
                If lSignOnCode <> 0 And lSignOnCode = lCheckPinCode Then

                    lClerkID = LongValue("ClerkID")

                    ' A match whose ClerkID is 0 or below is stored but the scan goes on, so that
                    ' value is returned if no positive match follows.
                    If lClerkID > 0 Then

                        Exit While

                    End If

                End If

            End If

            MoveNext()

        End While

        Close()

        Return lClerkID

    End Function

    ''' <summary>
    ''' Rebuilds SelectString from TableName, the optional where clause and m_szOrderBy, then opens
    ''' it. For example, Find("ClerkID = 3") with m_szOrderBy "Name" opens "Select * from Clerk
    ''' WHERE ClerkID = 3 ORDER BY Name". It returns True only when the open succeeds and at least
    ''' one row is present.
    ''' </summary>
    Public Function Find(ByVal szWhereClause As String,
                         Optional ByVal bReadOnly As Boolean = False) As Boolean

        m_Error.ErrorCode = 0
        m_Error.Description = String.Empty

        SelectString = "Select * from " & TableName

        ' An empty where clause selects every row, as ClerkHasPin relies on.
        If Len(szWhereClause) > 0 Then

            SelectString &= " WHERE " & szWhereClause

        End If

        If m_szOrderBy <> String.Empty Then

            SelectString &= " ORDER BY " & m_szOrderBy

        End If

        If Open(SelectString, bReadOnly) Then

            Return Not EOF

        Else

            Return False

        End If

    End Function

    ''' <summary>
    ''' Tells whether lCurrent appears among arrOffsets, where any negative entry acts as a
    ''' wildcard. A Nothing array matches everything, while an empty array matches nothing. For
    ''' example, {"2","5"} with 5 is True, {"-1"} is True for any value, and {"2"} with 5 is False.
    ''' </summary>
    Public Function OffsetMatch(ByVal arrOffsets As String(), ByVal lCurrent As Long) As Boolean

        Dim bSearch As Boolean = False

        If arrOffsets Is Nothing Then

            Return True

        End If
        For Each szOffset As String In arrOffsets

            ' Val reads the leading number of each string, so text with no leading number becomes
            ' 0 and matches an lCurrent of 0.
            Dim lOffset As Long = Val(szOffset)

            If lOffset < 0 Then

                bSearch = True

            End If

            If lOffset = lCurrent Then

                bSearch = True

            End If

            If bSearch = True Then

                Exit For

            End If

        Next

        Return bSearch

    End Function

End Class
