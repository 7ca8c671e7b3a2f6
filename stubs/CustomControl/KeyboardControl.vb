' Stands in for the CustomControl Windows Forms controls library (not to be had): the on-screen
' keyboard with its keys, and the option-button list of the condiment screen.
Namespace CustomControl

    ''' <summary>
    ''' On-screen keyboard: keeps which keys show as pressed (with the quantity sold on each) and
    ''' the text of its second pane.
    ''' </summary>
    Public Class KeyboardControl
        Inherits UserControl

        ''' <summary>One key of the keyboard and what pressing it does.</summary>
        Public Class cButton

            Public Enum enumKeyTypes
                eBlankKey
                ePlu
                eMedia
                eFunction
                eFunctionKey
                FunctionKey
                eDoKey
                eMenu
                eModifiers
                eClerk
                eSignOff
                eCloseDraw
                eChangeKeyboard
                eGotoKeyboard
                eGotoFunction
                eKeyboardPanel
                eQuickServiceKeyboard
                eItemGroups
                eCountdownItems
                eAdjustmentFunctions
                ModeKey
                ExitMode
                PosFunctions
                Manager_Options
                Prog_Options
                SendPrefData
                getPrefData
            End Enum

            ''' <summary>What a do-key (KeyType eDoKey) does, held in its KeyOffset.</summary>
            Public Enum DoKeyFunctionEnum
                dkSignOff
            End Enum

            Public KeyType As enumKeyTypes
            Public KeyOffset As Long
            Public KeyText As String = String.Empty
            Public ButtonColour As Color
            Public TextColour As Color
            Public ButtonGroup As Long
            Public FontName As String
            Public FontSize As Single
            Public FontStyle As FontStyle
            Public ImagePosition As Theme.ImagePosition
            Public SecurityEnabled As Boolean
            Public SecurityGroupsFlag As String
            Public ImageFileName As String = String.Empty
            ''' <summary>Key the sale path matches its sold items against for this button.</summary>
            Public CondiemntButtonKey As String = String.Empty

            Public Sub SetImageFileName(ByVal szAppPath As String, ByVal szFileName As String)
                ImageFileName = Theme.ImageFileName(szAppPath, szFileName)
            End Sub

        End Class

        ''' <summary>The keys showing as pressed, with the quantity shown on each.</summary>
        Public ReadOnly DepressedKeys As New Dictionary(Of String, Integer)

        Public PaneText2 As String = String.Empty

        Public Sub SetDepressedKey(ByVal szButtonKey As String, ByVal iQuantity As Integer)
            DepressedKeys(szButtonKey) = iQuantity
        End Sub

        Public Sub ClearDepressedKeys(ByVal bRedraw As Boolean)
            DepressedKeys.Clear()
            If bRedraw Then SafeInvalidate()
        End Sub

        Public Sub SafeInvalidate()
            RoundedListview.SafeInvalidateControl(Me)
        End Sub

    End Class

    ''' <summary>
    ''' Option buttons in sections of rows, as the condiment screen lays them out; Cols buttons
    ''' fit in a row.
    ''' </summary>
    Public Class ButtonOptionsList
        Inherits UserControl

        ''' <summary>A titled section of rows with its own colours, font and counters.</summary>
        Public Class cButtonOptionsListSection

            ''' <summary>A row of buttons, by button number.</summary>
            Public Class cButtonOptionsRow

                ''' <summary>One option button.</summary>
                Public Class cButtonOptionsItem
                    Public KeyText As String
                    Public KeyOffset As Long
                    Public OptionsGroup As String
                    Public ExistingItemKey As String
                    Public Selected As Boolean
                    Public OverridePLUPrice As Boolean
                    Public m_ButtonColour As Color
                    Public m_TextColor As Color
                    Public m_lOffset As Long
                    Public m_lKeysRight As Long
                    Public m_szFontName As String
                    Public m_iFontSize As Integer
                    Public m_bFontBold As Boolean
                    Public m_iFactor As Integer
                    Public m_eImagePosition As Theme.ImagePosition
                    Public m_iModifier As Integer
                    Public m_lButtonNo As Long
                    Public m_dFactorPrice As Double
                    Public m_bDefault As Boolean
                    Public m_szImageFileName As String = String.Empty

                    Public Sub SetImageFileName(ByVal szAppPath As String, ByVal szFileName As String)
                        m_szImageFileName = Theme.ImageFileName(szAppPath, szFileName)
                    End Sub
                End Class

                Public ReadOnly Buttons As New SortedDictionary(Of Long, cButtonOptionsItem)

                Public Sub AddButton(ByVal objButton As cButtonOptionsItem, ByVal lButtonNo As Long)
                    Buttons(lButtonNo) = objButton
                End Sub

            End Class

            Public GroupTitle As String
            Public BackColour As Color
            Public TextColor As Color
            Public FontName As String
            Public FontSize As Single
            Public m_bFontBold As Boolean
            Public ImagePosition As Theme.ImagePosition
            Public UseSectionCounters As Boolean
            Public OutPutNoWhenChanging As Boolean
            Public FreeItems As Integer
            Public ImageFileName As String = String.Empty
            Public ReadOnly Rows As New List(Of cButtonOptionsRow)

            Public Sub SetImageFileName(ByVal szAppPath As String, ByVal szFileName As String)
                ImageFileName = Theme.ImageFileName(szAppPath, szFileName)
            End Sub

            Public Sub AddRow(ByVal objRow As cButtonOptionsRow)
                Rows.Add(objRow)
            End Sub

        End Class

        Public ReadOnly Sections As New List(Of cButtonOptionsListSection)
        Public Cols As Integer = 4

        Public Sub AddSection(ByVal objSection As cButtonOptionsListSection)
            Sections.Add(objSection)
            RoundedListview.SafeInvalidateControl(Me)
        End Sub

        Public Sub Clear(ByVal bRedraw As Boolean)
            Sections.Clear()
            If bRedraw Then RoundedListview.SafeInvalidateControl(Me)
        End Sub

    End Class

End Namespace
