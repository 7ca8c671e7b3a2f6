''' <summary>
''' Keeps per-report X and Z counters for four levels in the BatchReportCounters table, one row per
''' report number. cBatchReportCounters.UpdateCounters finds or adds the row for a report, raises
''' the X or Z count of one level and saves it. FindCounters reads that row into a
''' cBatchReportCountersRec, whose cCounterRec objects hold each level's columns, and returns the
''' requested level. Levels 1 to 4 map to the column-name suffixes 1 to 4.
''' </summary>
Public Class cBatchReportCountersRec

    Public m_lReportNo As Long
    ''' <summary>
    ''' The constructor creates five slots. Slot 0 is never filled from the database, so levels use
    ''' indexes 1 to 4.
    ''' </summary>
    Public m_arrCounterRecs() As cCounterRec
    Public Default ReadOnly Property getRec(ByVal iLevel As Integer) As cCounterRec
        Get
            ' Level 0 and anything from 5 up return Nothing rather than throwing.
            If iLevel > 0 AndAlso iLevel < m_arrCounterRecs.Length Then
                Return m_arrCounterRecs(iLevel)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        m_lReportNo = dbRec.Fields("ReportNo")
        ' Each level reads the columns whose names end in its own number; for example, level 2
        ' reads XCountLevel2, ZCountLevel2 and LastZResetLevel2.
        For iLevel As Integer = 1 To m_arrCounterRecs.Length - 1
            m_arrCounterRecs(iLevel).Init(iLevel, dbRec)
        Next
    End Sub

    Public Sub New()
        ReDim m_arrCounterRecs(4)
        For i As Integer = 0 To m_arrCounterRecs.Length - 1
            If m_arrCounterRecs(i) Is Nothing Then
                m_arrCounterRecs(i) = New cCounterRec()
            End If
        Next
    End Sub

    Public Class cCounterRec
        Public m_lXCount As Long
        Public m_lZCount As Long
        Public m_dtLastZReset As Date
        Public Sub New()
        End Sub
        ''' <summary>
        ''' A level of 0 or below leaves the counters at their defaults.
        ''' </summary>
        Public Sub Init(ByVal iLevel As Integer, ByVal dbRec As cRecordset)
            If iLevel > 0 Then
                m_lXCount = dbRec.Fields("XCountLevel" & iLevel)
                m_lZCount = dbRec.Fields("ZCountLevel" & iLevel)
                m_dtLastZReset = dbRec.Fields("LastZResetLevel" & iLevel)
            End If
        End Sub
    End Class
End Class
Public Class cBatchReportCounters
    Inherits cRecordset


    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

    Public Overrides ReadOnly Property IndexInfo() As EposDatabase.cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property
    Public Overrides ReadOnly Property ProgramInfo() As EposDatabase.cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property
    Public Overrides ReadOnly Property FieldInfo() As EposDatabase.cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property
    ''' <summary>
    ''' No program info is added, so ProgramInfo returns Nothing for this table.
    ''' </summary>
    Public Sub New()
        TableName = "BatchReportCounters"

        '''''''''''''''''''''''''''''
        ' Setup the field info
        '''''''''''''''''''''''''''''
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection()
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("ReportNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "")
            AddField("ZCountLevel1", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")
            AddField("ZCountLevel2", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")
            AddField("ZCountLevel3", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")
            AddField("ZCountLevel4", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")
            AddField("XCountLevel1", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")
            AddField("XCountLevel2", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")
            AddField("XCountLevel3", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")
            AddField("XCountLevel4", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")
            AddField("LastZResetLevel1", cFieldInfo.enumdbFieldType.DateTime, 0, 16, False, "")
            AddField("LastZResetLevel2", cFieldInfo.enumdbFieldType.DateTime, 0, 16, False, "")
            AddField("LastZResetLevel3", cFieldInfo.enumdbFieldType.DateTime, 0, 16, False, "")
            AddField("LastZResetLevel4", cFieldInfo.enumdbFieldType.DateTime, 0, 16, False, "")
        End If

        '''''''''''''''''''''''''''''
        ' Setup date structure
        '''''''''''''''''''''''''''''
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection()
            Dim arrIndexes() As String = {"ReportNo"}
            AddIndex(1, arrIndexes, False)
        End If

    End Sub

    ''' <summary>
    ''' Nothing from this table is cached.
    ''' </summary>
    Public Overrides Sub UpdateCache()

    End Sub

    ''' <summary>
    ''' iLevel must be 1 to 4, because it is appended to the column name. A Z clear adds one to that
    ''' level's Z count and stamps the reset time with the current local time; otherwise only the X
    ''' count goes up. Returns the result of Update, and the recordset is closed either way.
    ''' </summary>
    Public Function UpdateCounters(ByVal lReportNo As Long, ByVal iLevel As Integer, ByVal bZClearLevel As Boolean) As Boolean
        If Me.Find("ReportNo=" & lReportNo, False) = True Then
            Me.Edit()
        Else
            Me.AddNew()
            Me.Fields("ReportNo") = lReportNo
        End If
        If bZClearLevel Then
            Me.Fields("ZCountLevel" & iLevel) = Me.Fields("ZCountLevel" & iLevel) + 1
            Me.Fields("LastZResetLevel" & iLevel) = Date.Now
        Else
            Me.Fields("XCountLevel" & iLevel) = Me.Fields("XCountLevel" & iLevel) + 1
        End If
        Dim bRet As Boolean = Update()
        Close()
        Return bRet
    End Function

    Public Function FindCounters(ByVal lReportNo As Long, ByVal iLevel As Integer) As cBatchReportCountersRec.cCounterRec
        Dim objRet As cBatchReportCountersRec.cCounterRec = Nothing
        Dim objCounters As cBatchReportCountersRec = Nothing
        ' Returns Nothing when the report has no row or iLevel is outside 1 to 4.
        If Me.Find("ReportNo=" & lReportNo, False) Then
            objCounters = New cBatchReportCountersRec()
            objCounters.InitFromDatabase(Me)
        End If
        If Not objCounters Is Nothing Then
            objRet = objCounters(iLevel)
        End If
        Return objRet

    End Function

End Class
