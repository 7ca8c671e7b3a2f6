' Stands in for the CustomControl Windows Forms controls library (not to be had): the input
' box, the flags list, the tri-state tree, the label, colour and font pickers and the buttons.
Namespace CustomControl

    ''' <summary>Tick state of a tree node; Mixed is a parent whose children differ.</summary>
    Public Enum CheckBoxState
        None
        Unchecked
        Checked
        Mixed
    End Enum

    ''' <summary>
    ''' Text box that keeps what its caller entered, with the kind of input it takes (PopupType),
    ''' its length limit and decimal places, and reads back as a number.
    ''' </summary>
    Public Class InputBox
        Inherits TextBox

        Public Enum MaskOptions
            Str
            Characters
            AlphaNumeric
            AlphaAll
            Number
            NumericOnly
            NoEditPopup
            eText
            eLong
            eNumber
            eTextBoxBrowse
            eTextBoxFreeText
        End Enum

        Public PopupType As MaskOptions = MaskOptions.Str
        Public DecimalPlaces As Integer = 0

        Public Property ISPassword() As Boolean
            Get
                Return UseSystemPasswordChar
            End Get
            Set(ByVal Value As Boolean)
                UseSystemPasswordChar = Value
            End Set
        End Property

        Public ReadOnly Property DoubleValue() As Double
            Get
                Return Math.Round(Val(Text), DecimalPlaces)
            End Get
        End Property

        Public ReadOnly Property LongValue() As Long
            Get
                Return CLng(Fix(Val(Text)))
            End Get
        End Property

    End Class

    ''' <summary>
    ''' List of numbered flags (from 1), each with a caption and a tick. Flag is the ticks as bits:
    ''' flag n is bit n - 1.
    ''' </summary>
    Public Class FlagsControl
        Inherits UserControl

        Private ReadOnly m_dictText As New SortedDictionary(Of Integer, String)
        Private m_lFlag As Long = 0

        Public Sub ClearFlagDescriptions()
            m_dictText.Clear()
        End Sub

        Public Property FlagText(ByVal iFlag As Integer) As String
            Get
                If m_dictText.ContainsKey(iFlag) Then Return m_dictText(iFlag)
                Return String.Empty
            End Get
            Set(ByVal Value As String)
                m_dictText(iFlag) = Value
            End Set
        End Property

        Public Property FlagValue(ByVal iFlag As Integer) As Boolean
            Get
                Return (m_lFlag And FlagBit(iFlag)) <> 0
            End Get
            Set(ByVal Value As Boolean)
                If Value Then
                    m_lFlag = m_lFlag Or FlagBit(iFlag)
                Else
                    m_lFlag = m_lFlag And Not FlagBit(iFlag)
                End If
            End Set
        End Property

        Private Shared Function FlagBit(ByVal iFlag As Integer) As Long
            Return 1L << (iFlag - 1)
        End Function

        Public Property Flag() As Long
            Get
                Return m_lFlag
            End Get
            Set(ByVal Value As Long)
                m_lFlag = Value
            End Set
        End Property

        ''' <summary>Height that shows every captioned flag, one per row.</summary>
        Public ReadOnly Property MaxHeight() As Integer
            Get
                Return m_dictText.Count * (Font.Height + 4)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Tree whose nodes carry a tick state: a node's own tick, or for a parent the state its
    ''' children share (Mixed when they differ).
    ''' </summary>
    Public Class TriStateTreeViewEx
        Inherits TreeView

        Private ReadOnly m_setNoBox As New HashSet(Of TreeNode)

        Public Sub New()
            CheckBoxes = True
        End Sub

        ''' <summary>Adds a node with text, image, tick state and tag to objNodes and returns it.</summary>
        Public Function AddTreeNode(ByVal objNodes As TreeNodeCollection, ByVal szText As String, ByVal iImageIndex As Integer, _
         ByVal eState As CheckBoxState, Optional ByVal objTag As Object = Nothing) As TreeNode
            Dim objNode As TreeNode = objNodes.Add(szText)
            objNode.ImageIndex = iImageIndex
            objNode.Tag = objTag
            objNode.Checked = (eState = CheckBoxState.Checked)
            If eState = CheckBoxState.None Then m_setNoBox.Add(objNode)
            Return objNode
        End Function

        ''' <summary>
        ''' A leaf's own state (None when added without a tick box); a parent's is its children's
        ''' common state, or Mixed.
        ''' </summary>
        Public Function GetTreeNodeState(ByVal objNode As TreeNode) As CheckBoxState
            If objNode.Nodes.Count = 0 Then
                If m_setNoBox.Contains(objNode) Then Return CheckBoxState.None
                Return If(objNode.Checked, CheckBoxState.Checked, CheckBoxState.Unchecked)
            End If
            Dim eState As CheckBoxState = GetTreeNodeState(objNode.Nodes(0))
            For Each objChild As TreeNode In objNode.Nodes
                If GetTreeNodeState(objChild) <> eState Then Return CheckBoxState.Mixed
            Next
            Return eState
        End Function

    End Class

    ''' <summary>Label with the library's own alignment names.</summary>
    Public Class LabelEx
        Inherits Label

        Public Enum eContentAlignment
            eMiddleLeft = ContentAlignment.MiddleLeft
        End Enum

        Public Shadows Property TextAlign() As eContentAlignment
            Get
                Return CType(MyBase.TextAlign, eContentAlignment)
            End Get
            Set(ByVal Value As eContentAlignment)
                MyBase.TextAlign = CType(Value, ContentAlignment)
            End Set
        End Property

    End Class

    ''' <summary>Shows and keeps one colour.</summary>
    Public Class ColorPicker
        Inherits Control

        Public Property Color() As Color
            Get
                Return BackColor
            End Get
            Set(ByVal Value As Color)
                BackColor = Value
            End Set
        End Property

    End Class

    ''' <summary>Status bar of the sale screen.</summary>
    Public Class StatusBarControl
        Inherits UserControl
    End Class

    ''' <summary>Button drawn in one of the library's colour themes.</summary>
    Public Class fsButton
        Inherits Button

        Public Enum Themes
            eDarkBlue
            eWinCEOrange
        End Enum

    End Class

    ''' <summary>Button-face layout settings shared by the library's buttons.</summary>
    Public Class Theme

        Public Enum ImagePosition
            None
        End Enum

        Public Enum TextAlignment
            TOP_LEFT
        End Enum

        ''' <summary>Full path of a button image: szFileName under szAppPath, or empty for none.</summary>
        Friend Shared Function ImageFileName(ByVal szAppPath As String, ByVal szFileName As String) As String
            If String.IsNullOrEmpty(szFileName) Then Return String.Empty
            Return szAppPath & szFileName
        End Function

    End Class

    Public Class ScreenSaver

        Public Enum enumMode
            eNone
            ePictures
            ePowerSave
            eScrollText
        End Enum

    End Class

    Public Class ReceiptDesign

        Public Enum eLineType
            Normal
            HeaderText
            FooterText
            Items
            Tax
            Tender
            TransactionInfoText
            UserText
        End Enum

        Public Enum eFieldType
            HeaderText
            FooterText
            UserText
            TransactionInfoText
            DateTime
            Clerk
            Terminal
            TransactionNo
            ItemQty
            ItemDesc
            ItemValue
            TotalItems
            Total
            TaxDescription
            TaxValue
            TenderDescription
            TenderValue
            Change
        End Enum

    End Class

End Namespace

Namespace CustomControl.FontCombo

    ''' <summary>Drop-down list of font names.</summary>
    Public Class FontComboBox
        Inherits ComboBox
    End Class

End Namespace
