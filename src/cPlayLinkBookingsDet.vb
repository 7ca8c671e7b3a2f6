''' <summary>
''' Maps the PlayLinkBookingsDet table. Its rows hold a booking reference, an item type, an offset,
''' a quantity, a total value, a committed flag, a clerk, a business date, units, a description and
''' a line key. The nested record class copies one current row out of any cRecordset by column name.
''' The constructor registers the field list and an index on BookingRef plus LineKey once, into
''' shared collections. UpdateCache does nothing, so no rows of this table are cached.
''' </summary>
Public Class cPlayLinkBookingsDet : Inherits cRecordset

    ''' <summary>
    ''' Holds one detail row copied out of a recordset. The description starts as an empty string
    ''' rather than Nothing until a row is loaded.
    ''' </summary>
    Public Class cPlayLinkBookingsDetRec

        Public m_lID As Long
        Public m_lBookingRef As Long
        Public m_eItemType As cTransItem.eLineTypes
        Public m_lOffset As Long
        Public m_iQty As Integer
        Public m_dValue As Double
        Public m_bCommited As Boolean
        Public m_lClerkID As Long
        Public m_dtBusDate As Date
        Public m_iUnits As Integer
        Public m_szDescription As String = String.Empty
        Public m_lLineKey As Long

        ''' <summary>
        ''' Reads each column of dbRec's current row by name, so dbRec must be positioned on a row.
        ''' ItemType is read as an integer and stored as a cTransItem.eLineTypes value, and the
        ''' TotalValue column lands in m_dValue.
        ''' </summary>
        Public Sub InitFromDataBase(ByVal dbRec As cRecordset)
            m_lID = dbRec.LongValue("ID")
            m_lBookingRef = dbRec.LongValue("BookingRef")
            m_eItemType = dbRec.IntValue("ItemType")
            m_lOffset = dbRec.LongValue("Offset")
            m_iQty = dbRec.IntValue("Qty")
            m_dValue = dbRec.DoubleValue("TotalValue")
            m_bCommited = dbRec.BoolValue("Commited")
            m_lClerkID = dbRec.LongValue("ClerkID")
            m_dtBusDate = dbRec.DateValue("BusDate")
            m_iUnits = dbRec.IntValue("Units")
            m_szDescription = dbRec.StringValue("Description")
            m_lLineKey = dbRec.LongValue("LineKey")
        End Sub
    End Class

#Region "Fields"
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    Private Shared m_Cache As Hashtable = Nothing
#End Region
#Region "Properties"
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
    ''' <summary>
    ''' Left empty, so refreshing a row of this table never touches m_Cache.
    ''' </summary>
    Public Overrides Sub UpdateCache()
    End Sub
    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property
#End Region
#Region "Methods"

    Public Sub New()
        MyBase.New()
        TableName = "PlayLinkBookingsDet"

        ' Built only by the first instance. Later instances reuse the shared field list.
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection()

            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, "")
            AddField("BookingRef", cFieldInfo.enumdbFieldType.NumericField, 0, 10, True, "")
            AddField("ItemType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")
            AddField("Offset", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "")
            AddField("Qty", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")
            AddField("TotalValue", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "")
            AddField("Commited", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "")
            AddField("ClerkID", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")
            AddField("BusDate", cFieldInfo.enumdbFieldType.SmallDateTime, 0, 6, False, "")
            AddField("Units", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 42, False, "")
            AddField("LineKey", cFieldInfo.enumdbFieldType.nVarCharField, 0, 20, False, "")

        End If
        ' Registers an index made of BookingRef followed by LineKey.
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            Dim szarFields(1) As String
            szarFields(0) = "BookingRef"
            szarFields(1) = "LineKey"

            AddIndex(1, szarFields)
        End If
    End Sub

#End Region
End Class
