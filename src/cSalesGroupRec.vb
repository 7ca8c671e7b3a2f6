''' <summary>
''' Holds one sales group row in memory. InitFromDatabase copies the number, description, major
''' group, room charge code and flag settings from the current recordset row, and the properties
''' expose them. The compulsory-entry settings are unpacked from the single Flags1 value. Printer
''' flags are loaded into a cPrinterControlFlags object that is created with the record and refilled
''' on each load. Description and XMLFriendlyDescription both build display text from the stored
''' description.
''' </summary>
Public Class cSalesGroupRec
    Public m_iSalesGroup As Integer
    Private m_szDescription As String
    Public m_iMajorGroup As Integer
    Private m_bCompulsoryTables As Boolean
    Private m_bCompulsoryPagerNo As Boolean
    Private m_bCompulsoryMobileNo As Boolean
    Private m_bCompulsoryBills As Boolean
    Public m_lRoomChargeCode As Long
    Private m_bCompulsoryTrackNumber As Boolean
    Public m_bCompulsoryCovers As Boolean
    Public m_bNoLoyaltyPointsOnItem As Boolean
    ''' <summary>
    ''' Created once per record and refilled by InitFromDatabase, so PrinterControlFlags returns the
    ''' same instance across reloads.
    ''' </summary>
    Private m_objPrinterControlFlags As cPrinterControlFlags = New cPrinterControlFlags

    Public Sub New()

    End Sub

    ''' <summary>
    ''' A Nothing or empty description falls back to the group number, so the text is never blank;
    ''' group 5 with no text gives "Sales Group 5".
    ''' </summary>
    Public Property Description() As String
        Get
            'Catch any blank descriptions
            If m_szDescription Is Nothing Then
                Description = "Sales Group " & m_iSalesGroup
            ElseIf m_szDescription.Length = 0 Then
                Description = "Sales Group " & m_iSalesGroup
            Else
                Description = m_szDescription
            End If

        End Get
        Set(ByVal Value As String)
            m_szDescription = Value
        End Set
    End Property

    ''' <summary>
    ''' The stripped text is made from a copy, so Description keeps the original text. Spaces
    ''' (32), digits and letters are kept. A null description becomes an empty string.
    ''' </summary>
    Public ReadOnly Property XMLFriendlyDescription() As String
        Get
            Dim iLoop As Integer
            'Banned chars in XML are 33 --> 47 and 58 --> 64 plus 91 --> 96 plus 123 --> 127
            If m_szDescription Is Nothing Then
                ' Writes the field itself, so after the first read the stored value is "" rather
                ' than Nothing; Description still falls back because it also tests for zero
                ' length.
                m_szDescription = ""
            End If
            Dim szDesc As String = m_szDescription
            If szDesc.Length > 0 Then
                ' Done before the removal loops, which would otherwise delete "&" (38): "Fish &
                ' Chips!" becomes "Fish  And  Chips" once "!" (33) is removed; characters above
                ' 127 pass through.
                szDesc = szDesc.Replace("&", " And ")
                For iLoop = 33 To 47
                    szDesc = szDesc.Replace(Chr(iLoop), "")
                Next
                For iLoop = 58 To 64
                    szDesc = szDesc.Replace(Chr(iLoop), "")
                Next
                For iLoop = 91 To 96
                    szDesc = szDesc.Replace(Chr(iLoop), "")
                Next
                For iLoop = 123 To 127
                    szDesc = szDesc.Replace(Chr(iLoop), "")
                Next
            End If
            XMLFriendlyDescription = szDesc

        End Get
    End Property

    Public ReadOnly Property CompulsoryBills() As Boolean
        Get
            Return m_bCompulsoryBills
        End Get
    End Property

    Public ReadOnly Property CompulsoryTables() As Boolean
        Get
            Return m_bCompulsoryTables
        End Get
    End Property

    Public ReadOnly Property CompulsoryPagerNo() As Boolean
        Get
            Return m_bCompulsoryPagerNo
        End Get
    End Property

    Public ReadOnly Property CompulsoryMobileNo() As Boolean
        Get
            Return m_bCompulsoryMobileNo
        End Get
    End Property

    Public ReadOnly Property CompulsoryTrackNumbers() As Boolean
        Get
            Return m_bCompulsoryTrackNumber
        End Get
    End Property

    Public ReadOnly Property PrinterControlFlags() As cPrinterControlFlags
        Get
            Return m_objPrinterControlFlags
        End Get
    End Property

    Public Sub InitFromDatabase(dbRec As cRecordset)

        m_iSalesGroup = dbRec.IntValue("SalesGroupNo")
        m_szDescription = dbRec.StringValue("Description")
        m_iMajorGroup = dbRec.IntValue("MajorGroupNo")
        Dim lFlags As Long = dbRec.LongValue("Flags1")
        Dim bNotUsed As Boolean
        Dim bNotUsed2 As Boolean
        Dim bNotUsed3 As Boolean
        Dim bNotUsed4 As Boolean
        Dim bNotUsed5 As Boolean
        Dim bNotUsed6 As Boolean
        Dim bNotUsed7 As Boolean
        Dim bNotUsed8 As Boolean
        Dim bNotUsed9 As Boolean
        ' The first seven outputs follow the same order as FlagText 1 to 7 in
        ' cSalesGroups.InitFlagDescriptions; the other nine outputs are discarded.
        cRecordset.ConvertDecimalToFlag(lFlags, m_bCompulsoryTables, m_bCompulsoryBills, m_bCompulsoryTrackNumber, m_bCompulsoryCovers, m_bNoLoyaltyPointsOnItem, m_bCompulsoryPagerNo, m_bCompulsoryMobileNo, bNotUsed, bNotUsed2, bNotUsed3, bNotUsed4, bNotUsed5, bNotUsed6, bNotUsed7, bNotUsed8, bNotUsed9)

        m_lRoomChargeCode = dbRec.LongValue("RoomChargeCode")
        m_objPrinterControlFlags.InitFlags(dbRec, "PrinterFlags")

    End Sub


End Class 'cSalesGroupRec
