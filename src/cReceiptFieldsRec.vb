''' <summary>
''' Describes one receipt-design field: line and field type, caption, column width, alignment and
''' example text, all set by the constructor and held in public fields.
''' </summary>
Public Class cReceiptFieldsRec

    Public m_szColWidth As Integer

    Public m_szDesc As String

    Public m_eJustfiy As StringAlignment

    Public m_eLineType As CustomControl.ReceiptDesign.eLineType

    Public m_szExampleText As String

    Public m_eFieldType As CustomControl.ReceiptDesign.eFieldType

    ''' <summary>
    ''' Each argument is copied into its field unchanged.
    ''' </summary>
    Public Sub New(ByVal LineType As CustomControl.ReceiptDesign.eLineType, ByVal FieldType As CustomControl.ReceiptDesign.eFieldType, ByVal szDesc As String, ByVal iWidth As Integer, ByVal Justify As StringAlignment, ByVal szExample As String)
        Me.m_eLineType = LineType
        Me.m_szDesc = szDesc
        Me.m_szColWidth = iWidth
        Me.m_eJustfiy = Justify
        Me.m_szExampleText = szExample
        m_eFieldType = FieldType
    End Sub

End Class
