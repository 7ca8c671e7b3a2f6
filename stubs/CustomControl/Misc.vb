' Stands in for the CustomControl Windows Forms controls library (not to be had): fonts, sounds,
' the pop-up keypad and the table plan records.
Namespace CustomControl

    ''' <summary>Fonts by name, size and style.</summary>
    Public Class cFonts

        Public Shared ReadOnly Property DefaultFontName() As String
            Get
                Return SystemFonts.DefaultFont.Name
            End Get
        End Property

        ''' <summary>A new font on each call: callers (cReportSummary) dispose the font they get.</summary>
        Public Shared Function GetFont(ByVal szFontName As String, ByVal fSize As Single, ByVal eStyle As FontStyle) As Font
            Return New Font(If(String.IsNullOrEmpty(szFontName), DefaultFontName, szFontName), If(fSize > 0, fSize, SystemFonts.DefaultFont.Size), eStyle)
        End Function

    End Class

    Public Class Sounds

        ''' <summary>Beeps at iFrequency Hz for iDuration ms, on a pool thread when bAsync.</summary>
        Public Shared Sub DoBeep(ByVal iFrequency As Integer, ByVal iDuration As Integer, ByVal bAsync As Boolean)
            If bAsync Then
                Threading.ThreadPool.QueueUserWorkItem(Sub(objState) Beep(iFrequency, iDuration))
            Else
                Beep(iFrequency, iDuration)
            End If
        End Sub

        Private Shared Sub Beep(ByVal iFrequency As Integer, ByVal iDuration As Integer)
            Try
                Console.Beep(iFrequency, iDuration)
            Catch ex As Exception
                ' No sound device here: the beep is skipped.
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Pop-up number pad: shows Title, starts from Value and gives back the Value entered when
    ''' closed with OK.
    ''' </summary>
    Public Class frmPopupKeypad
        Inherits Form

        Private ReadOnly m_txtValue As New TextBox

        Public Sub New(ByVal objOwner As Form, ByVal iDecimalPlaces As Integer, ByVal BackGround1 As Color, ByVal BackGround2 As Color, _
         ByVal ButtonColour As Color, ByVal TextColour As Color, ByVal eTheme As fsButton.Themes, ByVal bDisableBeep As Boolean, _
         ByVal szFontName As String, ByVal fFontSize As Single, ByVal eFontStyle As FontStyle, ByVal ButtonTextColour As Color, ByVal bPassword As Boolean)
            Owner = objOwner
            BackColor = BackGround1
            ForeColor = TextColour
            Font = cFonts.GetFont(szFontName, fFontSize, eFontStyle)
            m_txtValue.UseSystemPasswordChar = bPassword
            m_txtValue.Dock = DockStyle.Top
            Controls.Add(m_txtValue)
            Dim btnOK As New Button
            btnOK.Text = "OK"
            btnOK.DialogResult = DialogResult.OK
            btnOK.BackColor = ButtonColour
            btnOK.ForeColor = ButtonTextColour
            btnOK.Dock = DockStyle.Bottom
            Controls.Add(btnOK)
            AcceptButton = btnOK
        End Sub

        Public Property Title() As String
            Get
                Return Text
            End Get
            Set(ByVal Value As String)
                Text = Value
            End Set
        End Property

        Public Property Value() As String
            Get
                Return m_txtValue.Text
            End Get
            Set(ByVal Value As String)
                m_txtValue.Text = Value
            End Set
        End Property

    End Class

    ''' <summary>A table plan level: its screen size and background image.</summary>
    Public Class cTablePlanHeadRec
        Public m_Level As Long
        Public Description As String
        Public m_ScreenWidth As Integer
        Public m_ScreenHeight As Integer
        Public BackImage As String
        Public m_bIgnoreTableReservations As Boolean
    End Class

    Public Class TablePlanDetRec

        Public Enum TableType
            Table
        End Enum

    End Class

End Namespace
