''' <summary>
''' A recordset over the CondimentOptionsSections table, whose rows hold the title, colours, font,
''' image and flag settings of each options section under a header offset. The nested record class
''' copies one row and unpacks its Flags1 value into two read-only settings. The first constructor
''' call builds the shared field, index and program metadata, and DeleteDet removes every section
''' row for one offset.
''' </summary>
Public Class cCondimentOptionsSections : Inherits cRecordset

    ''' <summary>
    ''' Holds one section row. UseSectionCounters and OutPutNoWhenChanging are set only by
    ''' InitFromDataBase.
    ''' </summary>
    Public Class cCondimentOptionsSectionsRec
        Public m_lID As Long
        Public m_lOffset As Long
        Public m_lSectionNo As Long
        Public m_szDescription As String
        Public m_BackColour As Long
        Public m_FontFamily As String
        Public m_FontSize As Single
        Public m_bFontBold As Boolean
        Public m_TextColour As Long
        Public m_BtnImagePos As CustomControl.Theme.ImagePosition
        Public m_szImageFileName As String
        Public m_lFlags1 As Long
        Public m_iFreeItems As Integer

        Public Sub New()

        End Sub
        ''' <summary>
        ''' Reads every column of the row dbRec is positioned on, so dbRec must be open and sitting
        ''' on a row.
        ''' </summary>
        Public Sub InitFromDataBase(ByVal dbRec As cRecordset)
            m_lID = dbRec.LongValue("ID")
            m_lOffset = dbRec.LongValue("Offset")
            m_lSectionNo = dbRec.LongValue("SectionNo")
            m_szDescription = dbRec.StringValue("Description")
            m_BackColour = dbRec.LongValue("BackColour")
            m_FontFamily = dbRec.StringValue("FontFamily")
            ' FontSize is read as a Double and narrowed to Single.
            m_FontSize = CSng(dbRec.DoubleValue("FontSize"))
            m_bFontBold = dbRec.BoolValue("FontBold")
            m_TextColour = dbRec.LongValue("TextColour")
            m_szImageFileName = dbRec.StringValue("ImageFileName")
            ' The integer column is stored directly into the ImagePosition enum, with no range
            ' check.
            m_BtnImagePos = dbRec.IntValue("BtnImagePos")
            m_lFlags1 = dbRec.LongValue("Flags1")
            m_iFreeItems = dbRec.IntValue("FreeItems")
            ' The first two outputs unpacked from Flags1 become UseSectionCounters and
            ' OutPutNoWhenChanging; the remaining arguments are literals.
            ConvertDecimalToFlag(m_lFlags1, m_bUseSectionCounters, m_bOutPutNoWhenChanging, _
                                 False, False, False, False, False, False, False, _
                                 False, False, False, False, False, False, False)
        End Sub
        Private m_bUseSectionCounters As Boolean
        Public ReadOnly Property UseSectionCounters As Boolean
            Get
                Return m_bUseSectionCounters
            End Get
        End Property
        Private m_bOutPutNoWhenChanging As Boolean
        Public ReadOnly Property OutPutNoWhenChanging As Boolean
            Get
                Return m_bOutPutNoWhenChanging
            End Get
        End Property

    End Class

#Region "Cache related"
    Private Shared m_Cache As System.Collections.Hashtable = Nothing
    ''' <summary>
    ''' These collections are shared across instances, built by the first New() and reused by every
    ''' later instance.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

#End Region

#Region "Implementation"

#Region "Property Access"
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
    Public Overrides Sub UpdateCache()
    End Sub

    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Only the table name is set per instance; the shared definitions are filled only while they
    ''' are still Nothing.
    ''' </summary>
    Public Sub New()
        TableName = "CondimentOptionsSections"
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eCondimentOptions, _
            "PLU Options", "frmPLUOptionsSetup", 0, _
            True, False, True, True, True, True, False, False, String.Empty, True, String.Empty)
        End If
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, "")
            AddField("Offset", cFieldInfo.enumdbFieldType.NumericField, 0, 12, True, "")
            AddField("SectionNo", cFieldInfo.enumdbFieldType.NumericField, 0, 12, False, "")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 50, False, "")
            AddField("BackColour", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            AddField("FontFamily", cFieldInfo.enumdbFieldType.nVarCharField, 0, 35, False, String.Empty)
            AddField("FontSize", cFieldInfo.enumdbFieldType.NumericField, 2, 6, False, String.Empty)
            AddField("FontBold", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, String.Empty)
            AddField("TextColour", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            AddField("BtnImagePos", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            AddField("ImageFileName", cFieldInfo.enumdbFieldType.StringField, 0, 50, False, String.Empty)
            AddField("Flags1", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            AddField("FreeItems", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
        End If
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            Dim KeyFields(0) As String
            KeyFields(0) = "Offset"
            ' Sections are indexed on Offset, the column that DeleteDet and the BuildList and
            ' BuildTree queries filter on.
            AddIndex(1, KeyFields, False)
        End If

    End Sub
    ''' <summary>
    ''' Deletes every section row for lOffset and returns True only when Execute reports success. It
    ''' leaves the detail and header rows for that offset untouched.
    ''' </summary>
    Public Function DeleteDet(ByVal lOffset As Long) As Boolean
        Dim bReturn As Boolean = False
        If Execute("Delete From " & TableName & " Where Offset=" & lOffset, True) Then
            bReturn = True
        End If
        Return bReturn
    End Function
#End Region
#End Region
End Class
