' Holds the position, size, seating and reference of one table on a plan level, filled either with
' defaults by InitDefault or from a cRecordset row by InitFromDatabase. Its properties derive the
' description, reservation reference and seat count from those fields.
Imports CustomControl
Public Class cTablePlanDetRec
    Public m_Level As Long
    Public m_TableNo As Long
    Public m_xPos As Integer
    Public m_yPos As Integer
    Private m_szDescription As String
    Public m_Height As Integer
    Public m_Width As Integer
    Public m_TableType As TablePlanDetRec.TableType
    Public m_SeatsAccross As Integer
    Public m_SeatsDown As Integer
    Public m_bAutoSizeTable As Boolean
    Public m_lTableJoinNo As Long
    Private m_szResTableRef As String
    Public m_bTableDisabled As Boolean
    ''' <summary>
    ''' Never returns Nothing, so callers can use the description without a null check.
    ''' </summary>
    Public Property Description() As String
        Get
            If m_szDescription Is Nothing Then
                Return String.Empty
            End If
            Return m_szDescription
        End Get
        Set(ByVal Value As String)
            m_szDescription = Value
        End Set
    End Property
    ''' <summary>
    ''' Falls back to the table number when no reference is stored or it is empty, e.g. table 12
    ''' with no reference gives "12".
    ''' </summary>
    Public ReadOnly Property ResTableRef() As String
        Get
            If m_szResTableRef Is Nothing Then
                Return m_TableNo.ToString
            Else
                If m_szResTableRef.Length > 0 Then
                    Return m_szResTableRef
                Else
                    Return m_TableNo.ToString
                End If
            End If
        End Get
    End Property
    Public Sub New()
    End Sub

    ''' <summary>
    ''' A Table type counts only SeatsAccross; any other type counts seats on all four sides, e.g. 3
    ''' across and 2 down give 3*2 + 2*2 = 10.
    ''' </summary>
    Public ReadOnly Property TotalSeats() As Integer
        Get
            If m_TableType = TablePlanDetRec.TableType.Table Then
                Return m_SeatsAccross
            End If
            Return m_SeatsAccross * 2 + m_SeatsDown * 2
        End Get
    End Property

    ''' <summary>
    ''' Starts a 200 by 200 table at position (1,1) with no seats, auto-sizing on, no join and an
    ''' empty reference, so ResTableRef shows the table number.
    ''' </summary>
    Public Sub InitDefault(ByVal lLevelNo As Long, ByVal lTableNo As Long)
        m_Level = lLevelNo
        m_TableNo = lTableNo
        m_SeatsAccross = 0
        m_SeatsDown = 0
        m_xPos = 1
        m_yPos = 1
        m_Height = 200
        m_Width = 200
        m_TableType = TablePlanDetRec.TableType.Table
        m_szDescription = String.Empty
        m_bAutoSizeTable = True
        m_lTableJoinNo = 0
        m_szResTableRef = String.Empty
        m_bTableDisabled = False
    End Sub
    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        m_Level = dbRec.LongValue("LevelNo")
        m_TableNo = dbRec.LongValue("TableNo")
        m_SeatsAccross = dbRec.IntValue("SeatsAccross")
        m_SeatsDown = dbRec.IntValue("SeatsDown")
        m_xPos = dbRec.IntValue("xPos")
        m_yPos = dbRec.IntValue("yPos")
        m_Height = dbRec.IntValue("Height")
        m_Width = dbRec.IntValue("Width")
        ' The stored integer is cast to the enum without a range check, so an unknown number
        ' passes through as is.
        m_TableType = CType(dbRec.IntValue("TableType"), CustomControl.TablePlanDetRec.TableType)
        m_szDescription = dbRec.StringValue("Description")
        m_bAutoSizeTable = dbRec.BoolValue("AutoSizeTable")
        m_lTableJoinNo = dbRec.LongValue("TableJoinNo")
        m_szResTableRef = dbRec.StringValue("ResTableRef")
        m_bTableDisabled = dbRec.BoolValue("TableDisabled")
    End Sub
End Class
