' Maps the MacroDet table onto the cRecordset base class. The constructor sets the table name and,
' on first construction only, builds the shared program, field and index descriptions that every
' instance returns through the overridden properties. For import, RenvaDexGetDataPreFetch deletes
' every row of the table and DecodeRenvaDexLine turns one tab-separated line into a row,
' converting each column by its field type.
Imports System
Imports System.Data


Public Class cMacroDet
    Inherits cRecordset

    ''' <summary>
    ''' Shared by all instances and filled once by the first constructor call; the Nothing checks in
    ''' New keep later instances from adding duplicates.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property

    Public Overrides ReadOnly Property ProgramInfo() As cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property

    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property

    Public Overrides Sub UpdateCache()

    End Sub

    ''' <summary>
    ''' Empties the whole table with a Delete that has no Where clause; returns True exactly when
    ''' Execute returns True.
    ''' </summary>
    Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cRecordset.cProgInfo) As Boolean
        If Execute("Delete From " & TableName, True) = True Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Lines that are Nothing, empty, or whose tab-separated column count differs from
    ''' arrFields.Count are ignored. Columns are matched to fields by position, so the i-th column
    ''' is written to the i-th field.
    ''' </summary>
    Public Overrides Sub DecodeRenvaDexLine(ByVal arrFields As System.Collections.ArrayList, ByVal objProgram As cRecordset.cProgInfo, ByVal szLine As String)
        If Not szLine Is Nothing AndAlso szLine.Length > 0 Then
            Dim arrLine() As String = szLine.Split(CChar(vbTab))
            Dim szSQL As String = String.Empty
            If arrLine.Length = arrFields.Count Then
                ' The ID = -1 query opens an editable recordset; with no row AddNew creates one,
                ' and a single existing row is edited instead. With more than one row nothing is
                ' written, but the recordset is still closed.
                If Open("Select * From " & TableName & " WHERE ID = -1", False) = True Then
                    If RecordCount <= 1 Then
                        If EOF = True Then
                            AddNew()
                        Else
                            Edit()
                        End If
                        Dim objField As cFieldInfo
                        Dim iIndex As Integer

                        For iIndex = 0 To arrFields.Count - 1
                            objField = CType(arrFields.Item(iIndex), cFieldInfo)
                            If objField Is Nothing = False Then
                                Dim szLineValue As String = arrLine.GetValue(iIndex)
                                Select Case objField.Type
                                    ' Key, foreign-key and database-default columns are skipped,
                                    ' so their column text is ignored.
                                    Case cFieldInfo.enumdbFieldType.DatabaseDefault, _
                                         cFieldInfo.enumdbFieldType.KeyField, _
                                         cFieldInfo.enumdbFieldType.ForeignKeyField
                                    ' Expects date and time separated by one space, date parts by
                                    ' '/' and time parts by ':', read as day, month, year and
                                    ' hours, minutes, seconds. Without exactly two space-separated
                                    ' parts the field is left unset; a part that fails to convert,
                                    ' or a date or time without three parts, leaves those values 0
                                    ' when passed to MakeDate.
                                    Case cFieldInfo.enumdbFieldType.DateTime
                                        Dim arrValues() As String = szLineValue.Split(CChar(" "))
                                        If arrValues.Length = 2 Then
                                            Dim arrDate() As String = arrValues.GetValue(0).ToString.Split(CChar("/"))
                                            Dim arrTime() As String = arrValues.GetValue(1).ToString.Split(CChar(":"))
                                            Dim iDay As Integer
                                            Dim iMon As Integer
                                            Dim iYear As Integer
                                            Dim iHours As Integer
                                            Dim iMins As Integer
                                            Dim iSeconds As Integer

                                            If arrDate.Length = 3 Then
                                                Try
                                                    iDay = CInt(arrDate.GetValue(0))
                                                Catch

                                                End Try
                                                Try
                                                    iMon = CInt(arrDate.GetValue(1))
                                                Catch

                                                End Try
                                                Try
                                                    iYear = CInt(arrDate.GetValue(2))
                                                Catch

                                                End Try
                                            End If
                                            If arrTime.Length = 3 Then
                                                Try
                                                    iHours = CInt(arrTime.GetValue(0))
                                                Catch

                                                End Try
                                                Try
                                                    iMins = CInt(arrTime.GetValue(1))
                                                Catch

                                                End Try
                                                Try
                                                    iSeconds = CInt(arrTime.GetValue(2))
                                                Catch

                                                End Try
                                            End If
                                            Dim dteValue As Date = cUtilities.MakeDate(iDay, iMon, iYear, iHours, iMins, iSeconds)
                                            Fields(objField.FieldName, Nothing) = dteValue
                                        End If
                                    ' Only the exact text "1" stores True; any other value,
                                    ' including empty, stores False.
                                    Case cFieldInfo.enumdbFieldType.BitField
                                        If arrLine(iIndex) = "1" Then
                                            Fields(objField.FieldName, Nothing) = True
                                        Else
                                            Fields(objField.FieldName, Nothing) = False
                                        End If
                                    ' Any other field type stores the raw column text.
                                    Case Else
                                        Fields(objField.FieldName, Nothing) = szLineValue
                                End Select
                            End If
                        Next iIndex
                        Update()

                    End If
                End If
                Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the table name on every instance but builds the shared descriptions only while they are
    ''' Nothing, so later instances reuse what the first one built.
    ''' </summary>
    Public Sub New()

        Me.TableName = "MacroDet"
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eMacros, "Macros", "frmMacros", 0, True, False, True, True, True, True, True, False, String.Empty, True, String.Empty)
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            ' ID is the key field, which DecodeRenvaDexLine skips on import; the other four fields
            ' are numeric.
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("MacroNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, String.Empty)
            AddField("MacroLineNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            AddField("KeyType", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            AddField("KeyOffset", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)

        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection

            ' Index 1 covers MacroNo alone and index 2 MacroNo followed by MacroLineNo.
            Dim arrFields1() As String = {"MacroNo"}
            AddIndex(1, arrFields1, False)
            Dim arrFields2() As String = {"MacroNo", "MacroLineNo"}
            AddIndex(2, arrFields2, False)
        End If


    End Sub

End Class
