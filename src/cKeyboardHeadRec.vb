''' <summary>
''' Holds the header settings of one keyboard, copied from a database row by InitFromDatabase. Most
''' values are public fields, but Description, KioskText and BackGroundImage are read-only
''' properties that return an empty string instead of Nothing. Once loaded, the object has no link
''' back to the recordset.
''' </summary>
Public Class cKeyboardHeadRec

    ''' <summary>
    ''' Backed by Byte so that the ByteValue read in InitFromDatabase fits it without widening.
    ''' </summary>
    Enum eKeyBoardType As Byte

        eUnknown = 0

        eMainKeyboard = 1

        eReportsKeyboard = 2

        eFunctionBar = 3

        eQuickServiceKeyboard = 4

        ePaymentKeyboard = 5

        eProgramKeyboard = 6

        eKVProgramKeyboard = 7

        eKVBumpBar = 8

        eMainMenuKeyboard = 9

    End Enum
    Public Enum eScreenMode
        eNormal = 0
        eFullScreen = 1
        ePartialScreen = 2
    End Enum

    Public m_KeyboardNo As Integer
    ''' <summary>
    ''' Set only by InitFromDatabase; outside code reads it through Description.
    ''' </summary>
    Dim m_Description As String
    Public m_Theme As Integer
    Public m_UntilClear As Boolean
    Public m_ExcludeFromMenuExport As Boolean
    Public m_MinItems As Integer
    Public m_MaxItems As Integer
    Public m_NextKeyboard As Integer
    Public m_eKeyboardType As eKeyBoardType
    Public m_ClearOnMaxItems As Boolean
    Public m_iPriceLevel As Integer
    Public m_eImageScale As Integer
    Dim m_szBackGroundImage As String
    Dim m_szKioskText As String


    Dim m_eScreenMode As eScreenMode



    Public Sub New()
    End Sub

    ReadOnly Property Description As String
        Get
            ' Returns an empty string instead of Nothing, so callers can use Length or compare
            ' text without a null check. KioskText and BackGroundImage follow the same rule.
            If m_Description Is Nothing Then
                Return String.Empty
            Else
                Return m_Description
            End If
        End Get
    End Property

    Property ScreenMode As eScreenMode
        Get
            Return m_eScreenMode
        End Get
        Set(ByVal Value As eScreenMode)
            m_eScreenMode = Value
        End Set
    End Property

    ReadOnly Property KioskText As String
        Get
            If m_szKioskText Is Nothing Then
                Return String.Empty
            Else
                Return m_szKioskText
            End If
        End Get
    End Property

    ReadOnly Property BackGroundImage As String
        Get
            If m_szBackGroundImage Is Nothing Then
                Return String.Empty
            Else
                Return m_szBackGroundImage
            End If
        End Get
    End Property

    ''' <summary>
    ''' Copies each column by name from the recordset's current row. Every column read here must
    ''' exist in the query that produced dbRec.
    ''' </summary>
    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)

        m_KeyboardNo = dbRec.IntValue("KeyboardNo")
        m_Description = dbRec.StringValue("Description")
        m_Theme = dbRec.IntValue("Theme")
        m_UntilClear = dbRec.BoolValue("UntilClear")
        m_ExcludeFromMenuExport = dbRec.BoolValue("ExcludeFromMenuExport")
        m_MinItems = dbRec.IntValue("MinItems")
        m_MaxItems = dbRec.IntValue("MaxItems")
        m_NextKeyboard = dbRec.IntValue("NextKeyboard")
        m_eKeyboardType = dbRec.ByteValue("KeyBoardType")
        m_ClearOnMaxItems = dbRec.BoolValue("ClearOnMaxItems")
        m_szBackGroundImage = dbRec.StringValue("BackImage")
        m_szKioskText = dbRec.StringValue("KioskText")
        m_iPriceLevel = dbRec.IntValue("PriceLevel")
        m_eImageScale = dbRec.IntValue("ImageScale")
        ' The Integer is converted to the enum without a range check, so a stored value outside 0
        ' to 2 is kept as an unnamed enum value.
        m_eScreenMode = dbRec.IntValue("ScreenMode")
    End Sub


End Class
