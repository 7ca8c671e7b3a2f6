' Holds one keyboard group's display settings: number, description, colours, theme and font.
' InitFromDatabase fills them from a row.
Imports System.Drawing

Public Class cKeyboardGroupsRec

    Public m_lGroupNo As Long
    Public m_szDescription As String
    Public m_objButtonColor As Color
    Public m_objButtonTextColor As Color
    Public m_eTheme As CustomControl.fsButton.Themes
    Public m_szFontName As String
    Private m_iFontSize As Integer
    Public m_eFontStyle As FontStyle

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Reads back at least 8, so an unset 0 or a stored 6 reads as 8, while the stored value itself
    ''' is kept.
    ''' </summary>
    Public Property FontSize() As Integer
        Get
            If m_iFontSize < 8 Then
                Return 8
            Else
                Return m_iFontSize
            End If
        End Get
        Set(ByVal Value As Integer)
            m_iFontSize = Value
        End Set
    End Property

    ''' <summary>
    ''' Colours are read as ARGB integers. The font size is written to the field directly, but the
    ''' getter still enforces the minimum of 8.
    ''' </summary>
    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        m_lGroupNo = dbRec.Fields("GroupNo")
        m_szDescription = dbRec.StringValue("Description")
        m_objButtonColor = Color.FromArgb(dbRec.Fields("ButtonColour"))
        m_objButtonTextColor = Color.FromArgb(dbRec.Fields("ButtonTextColour"))
        m_eTheme = dbRec.Fields("KeybTheme")
        m_szFontName = dbRec.Fields("KeybFontName")
        m_iFontSize = dbRec.Fields("KeybFontSize")
        m_eFontStyle = dbRec.Fields("KeybFontStyle")
    End Sub

End Class
