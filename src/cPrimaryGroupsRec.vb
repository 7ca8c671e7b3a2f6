''' <summary>
''' Holds one primary group row, filled by InitFromDatabase from a cRecordset: number, description,
''' room charge code, the compulsory-covers option from Flags1, and printer flags. Description never
''' comes back empty because it falls back to the group number. XMLFriendlyDescription gives a form
''' of the stored text with punctuation removed.
''' </summary>
Public Class cPrimaryGroupsRec

    Public m_lPrimaryGroup As Integer

    Private m_szDescription As String

    Public m_lRoomChargeCode As Long

    Public m_bCompulsoryCovers As Boolean

    ''' <summary>
    ''' Created with the record, so PrinterControlFlags never returns Nothing; InitFromDatabase
    ''' fills it from the PrinterFlags column.
    ''' </summary>
    Private m_objPrinterControlFlags As New cPrinterControlFlags

    Public Property Description() As String
        Get
            ' Nothing and empty both fall back, e.g. group 4 with a blank description reads as
            ' Primary Group 4.
            If (Me.m_szDescription Is Nothing = True) Then
                Return "Primary Group " + CStr(Me.m_lPrimaryGroup)
            End If
            If (Me.m_szDescription.Length = 0) Then
                Return "Primary Group " + CStr(Me.m_lPrimaryGroup)
            End If
            Return Me.m_szDescription
        End Get
        Set(ByVal Value As String)
            Me.m_szDescription = Value
        End Set
    End Property

    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        ' CInt throws OverflowException if the stored number is outside the Integer range.
        Me.m_lPrimaryGroup = CInt(dbRec.LongValue("PrimaryGroupNo"))
        Me.m_szDescription = dbRec.StringValue("Description")
        Me.m_lRoomChargeCode = dbRec.LongValue("RoomChargeCode")
        '*
        Dim lFlags1 As Long = dbRec.LongValue("Flags1")
        ' m_bCompulsoryCovers is the only value derived from Flags1 here.
        cRecordset.ConvertDecimalToFlag(lFlags1, Me.m_bCompulsoryCovers)
        '*
        Me.m_objPrinterControlFlags.InitFlags(dbRec, "PrinterFlags")
    End Sub

    Public ReadOnly Property PrinterControlFlags() As cPrinterControlFlags
        Get
            Return m_objPrinterControlFlags
        End Get
    End Property

    ''' <summary>
    ''' Reading this property strips a copy of the stored description, so Description keeps the
    ''' original text. Nothing becomes empty, and Description then falls back to "Primary Group n".
    ''' </summary>
    Public ReadOnly Property XMLFriendlyDescription() As String
        Get
            If (String.IsNullOrEmpty(Me.m_szDescription) = True) Then
                m_szDescription = String.Empty
            End If
            Dim szDesc As String = Me.m_szDescription
            If (szDesc.Length > 0) Then
                ' Ampersands are replaced first because the range 33 to 47 would otherwise delete
                ' them outright; Fish & Chips becomes Fish  And  Chips, with doubled spaces.
                szDesc = szDesc.Replace("&", " And ")
                ' The four ranges cover the ASCII symbols between space and DEL plus DEL itself,
                ' leaving letters, digits, spaces and characters above 127; Drinks (Hot) becomes
                ' Drinks Hot.
                For Asc As Integer = 33 To 47
                    szDesc = szDesc.Replace(Chr(Asc), "")
                Next
                For Asc As Integer = 58 To 64
                    szDesc = szDesc.Replace(Chr(Asc), "")
                Next
                For Asc As Integer = 91 To 96
                    szDesc = szDesc.Replace(Chr(Asc), "")
                Next
                For Asc As Integer = 123 To 127
                    szDesc = szDesc.Replace(Chr(Asc), "")
                Next
            End If
            Return szDesc
        End Get
    End Property

End Class
