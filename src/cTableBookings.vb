''' <summary>
''' Describes the TableBookings table to the cRecordset base: its field list, program info and a
''' BookingRef index are built once into shared collections on first construction and handed out by
''' the overriding properties, and Purge removes bookings arriving before a given date.
''' </summary>
Public Class cTableBookings
    Inherits cRecordset

    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    Private Shared m_Cache As Hashtable = Nothing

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
    Public Sub New()
        MyBase.new()
        'Initialize class
        TableName = "TableBookings"

        ' The collections are Shared, so only the first instance fills them and later instances
        ' reuse them.
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
        End If
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, "")
            AddField("BookingRef", cFieldInfo.enumdbFieldType.VarCharField, 0, 50, True, "")
            AddField("Tables", cFieldInfo.enumdbFieldType.VarCharField, 0, 40, False, "")
            AddField("ArivalDateTime", cFieldInfo.enumdbFieldType.DateTime, 0, 10, False, "")
            AddField("Description", cFieldInfo.enumdbFieldType.VarCharField, 0, 50, False, "")
            AddField("Covers", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "")
        End If
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            Dim szFields() As String = {"BookingRef"}
            ' Index 1 covers BookingRef alone.
            AddIndex(1, szFields, False)
        End If
    End Sub
    ''' <summary>
    ''' Left empty, so a cache refresh does nothing for this table.
    ''' </summary>
    Public Overrides Sub UpdateCache()

    End Sub
    Public Sub Purge(ByVal dtBeforeDate As Date)
        ' Deletes every booking whose ArivalDateTime is earlier than dtBeforeDate, comparing
        ' against the date as formatted by MakeSqlDate.
        Execute("Delete From TableBookings Where ArivalDateTime < " & MakeSqlDate(dtBeforeDate, True), True)
    End Sub
End Class
