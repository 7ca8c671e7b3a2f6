Imports System.Drawing.Printing

'
Public Class cPrintSpooler
    Inherits cRecordset
    'Shared vars for field and program
    Private Shared m_FieldInfo As cCollection
    ''' <summary>
    ''' Field, program and index metadata are Shared and built once by the first constructor call.
    ''' </summary>
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    '
    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property
    '
    ''' <summary>
    ''' Program Options used to setup security permissions 
    ''' </summary>
    Public Overrides ReadOnly Property ProgramInfo() As cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property
    '
    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property
    '
    Public Overrides Sub UpdateCache()
    End Sub
    '
    'Set up the db fields etc
    Public Sub New()
        MyBase.TableName = "PrintSpooler"
        '
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            'Now set up the field info for this class   (see cRecordSet)
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, "")
            AddField("ReportFileName", cFieldInfo.enumdbFieldType.StringField, 0, 40, True, "")
            AddField("ReporType", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "")
            AddField("ReportTitle", cFieldInfo.enumdbFieldType.nVarCharField, 0, 100, False, "")
            AddField("ReportDateTime", cFieldInfo.enumdbFieldType.DateTime, 0, 16, False, "")
            AddField("SpooledByClerk", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "")
        End If
        '
        If m_CollIndexes Is Nothing Then
            ' Index 1 covers ReportFileName, the column DeleteOldFiles matches on.
            m_CollIndexes = New cCollection
            '
            Dim arrFields(0) As String
            '
            arrFields(0) = "ReportFileName"
            '
            AddIndex(1, arrFields, False)
        End If
        '
    End Sub
    '
    Public Sub DeleteOldFiles(ByVal szAppPath As String)
        Dim szSql As String
        Dim datDelete As Date = Date.Now
        ' The cutoff is 60 days before the current local time, and rows dated earlier are purged.
        Dim datOlderThan As Date = datDelete.AddDays(-60)
        Dim arrFiles As New ArrayList
        Dim szFile As String
        '
        szSql = "Select * From " & Me.TableName & " Where ReportDateTime < " & MakeSqlDate(datOlderThan, True)
        '
        If Open(szSql, True) Then
            Do While EOF = False
                ' Names are collected first so that the row and file deletes run after this
                ' recordset is closed.
                arrFiles.Add(Fields("ReportFileName"))
                '
                MoveNext()
            Loop
        End If
        Close()
        '
        For Each szFile In arrFiles
            ' szAppPath must end with a path separator; for example, app path X\ and name R1 give
            ' X\SpooledFiles\R1.Bin. Single quotes in the name are doubled for the SQL literal.
            ' Every row with that name is deleted before its file.
            Dim szFullFileName As String = szAppPath & "SpooledFiles\" & szFile & ".Bin"
            '
            Me.DeleteALL("ReportFileName='" & Replace(szFile, "'", "''") & "'")
            '
            cUtilities.DeleteFile(szFullFileName)
        Next
        '
    End Sub
End Class
