' Holds one keyboard key's layout, caption and behaviour (cKeyboardDetRec) and a per-keyboard
' cache of those keys (cKeyboardDetCache). A record is filled either by column name from a
' cRecordset (InitFromDatabase) or by column position from an open result set
' (InitFromSqlCeResultSet). Its derived properties then work out the key's quarter-grid sector,
' its position inside that quarter, whether it shows on a handheld and its displayed caption. The
' cache stores records under a zero-padded "page:row:col" string, so AddDet, RemoveDet and
' FindCache must all build that key the same way. Adding a record at an occupied position replaces
' the earlier one.
Imports CustomControl
Imports CustomControl.KeyboardControl
Imports System.Drawing

Public Class cKeyboardDetRec
    Public m_KeyboardNo As Long
    Public m_KeyRow As Integer
    Public m_KeyCol As Integer
    Private m_KeyText As String
    Public m_KeyColour As Long
    Public m_KeyType As cButton.enumKeyTypes
    Public m_KeyOffset As Long
    Public m_KeysRight As Integer
    Public m_KeysDown As Integer
    Public m_FontFamily As String
    Public m_FontSize As Single
    Public m_FontStyle As FontStyle
    Public m_TextColour As Long
    Public m_PageNo As Integer
    Public m_BtnImagePos As CustomControl.Theme.ImagePosition
    ''' <summary>
    ''' Stays TOP_LEFT only until one of the loaders overwrites it, since both loaders assign it.
    ''' </summary>
    Public m_eTextAlignment As CustomControl.Theme.TextAlignment = Theme.TextAlignment.TOP_LEFT
#Region "New fields added Sys14"
    Public m_SecurityGroups As String
    Public m_SecurityEnabled As Boolean
    Public m_ID As Long
    Public m_szImageFileName As String
#End Region
    Public m_ButtonGroupNo As Long
    Public m_UseItemDescription As Boolean
    ''' <summary>
    ''' Returns an empty string instead of Nothing, so callers can test Length without a null check.
    ''' The backing field is public, so reading m_szItemData directly skips this guard.
    ''' </summary>
    Public Property ItemData() As String
        Get
            If m_szItemData Is Nothing Then
                Return String.Empty
            Else
                Return m_szItemData
            End If
        End Get
        Set(ByVal value As String)
            m_szItemData = value
        End Set
    End Property
    Public m_szItemData As String
    Public m_iModifier As Integer '5.94 Moved here as fixes 535 bug
    Public m_iPromptGroup As Integer '6.02

    Public m_dPrice As Decimal
    Public m_bOverridePrice As Boolean
    Public m_iPriceLevel As Integer
    Public m_bIgnoreCondiments As Boolean
    Public m_lPrintGroup As Long
    Private m_szUserID As String
    ''' <summary>
    ''' Same Nothing-to-empty rule as ItemData, but here the backing field is private.
    ''' </summary>
    Public Property UserID() As String
        Get
            If m_szUserID Is Nothing Then
                Return String.Empty
            Else
                Return m_szUserID
            End If
        End Get
        Set(ByVal Value As String)
            m_szUserID = Value
        End Set
    End Property
    ''' <summary>
    ''' Splits the grid into four quarters numbered 1 top-left, 2 top-right, 3 bottom-left and 4
    ''' bottom-right, then adds 4 for each page after the first. With height 6, width 8, page 2, row
    ''' 5 and col 3, the midpoints are 3 and 4, so the result is 3 + 4 = 7. CInt rounds halves to
    ''' even, so a height of 5 gives a midpoint of 2 and a height of 7 gives 4. Rows outside 1 to
    ''' height return 0, while any column outside 1 to the midpoint counts as the right half.
    ''' </summary>
    Default Public ReadOnly Property Sector(ByVal iNormalGridHeight As Integer, ByVal iNormalGridWidth As Integer) As Integer
        Get
            'Return sector number on current keyboard
            Dim iGridMidHeight As Integer
            Dim iGridMidWidth As Integer
            Dim iAddForPage As Integer

            Dim iPageNoMinusOne As Integer
            iGridMidHeight = CInt((iNormalGridHeight / 2))
            iGridMidWidth = CInt((iNormalGridWidth / 2))

            iAddForPage = 0


            iPageNoMinusOne = (m_PageNo - 1)


            ' Page 0 or 1 adds nothing, so those pages share sectors 1 to 4.
            If m_PageNo > 1 Then iAddForPage = iPageNoMinusOne * 4
            If m_KeyRow >= 1 And m_KeyRow <= iGridMidHeight Then
                If m_KeyCol >= 1 And m_KeyCol <= iGridMidWidth Then
                    Return 1 + iAddForPage
                Else
                    Return 2 + iAddForPage
                End If
            ElseIf m_KeyRow > iGridMidHeight And m_KeyRow <= iNormalGridHeight Then
                If m_KeyCol >= 1 And m_KeyCol <= iGridMidWidth Then
                    Return 3 + iAddForPage
                Else
                    Return 4 + iAddForPage
                End If
            End If

            Return 0
        End Get
    End Property
    ''' <summary>
    ''' Gives the row within its quarter. With a height of 6, row 5 becomes 2 and row 2 stays 2. A
    ''' row of 0 or below is also offset, so 0 becomes -3.
    ''' </summary>
    Public ReadOnly Property SectorRow(ByVal iNormalGridHeight As Integer) As Integer
        Get
            Dim iGridMidHeight As Integer
            iGridMidHeight = CInt(iNormalGridHeight / 2)
            If m_KeyRow >= 1 And m_KeyRow <= iGridMidHeight Then Return m_KeyRow
            Return m_KeyRow - iGridMidHeight
        End Get
    End Property
    ''' <summary>
    ''' Column counterpart of SectorRow, using the same midpoint rounding. With a width of 8, column
    ''' 7 becomes 3.
    ''' </summary>
    Public ReadOnly Property SectorCol(ByVal iNormalGridWidth As Integer) As Integer
        Get
            Dim iGridMidWidth As Integer
            iGridMidWidth = CInt(iNormalGridWidth / 2)
            If m_KeyCol >= 1 And m_KeyCol <= iGridMidWidth Then Return m_KeyCol
            Return m_KeyCol - iGridMidWidth
        End Get
    End Property
    ''' <summary>
    ''' A key must span at least one cell right and down. Change-keyboard, goto-function and
    ''' close-drawer keys then stay included whatever their offset. Blank and countdown keys need a
    ''' non-empty caption, sign-off keys are always excluded, and every other type needs a non-zero
    ''' m_KeyOffset.
    ''' </summary>
    Public ReadOnly Property HandHeldIncludeKey(ByVal bFunctionBar As Boolean, ByVal bProgramKeyboard As Boolean) As Boolean
        Get
            'Returns whether keys include on handheld display
            Dim bKeyOK As Boolean = False
            If m_KeysDown > 0 And m_KeysRight > 0 Then bKeyOK = True
            If bKeyOK Then
                Select Case m_KeyType
                    Case cButton.enumKeyTypes.eChangeKeyboard, cButton.enumKeyTypes.eGotoFunction, cButton.enumKeyTypes.eCloseDraw
                    ' Goes through the KeyText property, so with m_UseItemDescription set the
                    ' looked-up description is tested, not the stored text.
                    Case cButton.enumKeyTypes.eBlankKey, cButton.enumKeyTypes.eCountdownItems : If KeyText.Length = 0 Then Return False 'no text on key
                    Case cButton.enumKeyTypes.eSignOff : Return False 'we never include these
                    Case Else
                        If m_KeyOffset = 0 Then bKeyOK = False
                End Select
            End If
            Return bKeyOK
        End Get
    End Property
    ''' <summary>
    ''' Only PLU keys have a group, and for them m_KeyOffset is passed as the PLU number. Every
    ''' other key type gives 0.
    ''' </summary>
    Public ReadOnly Property CountDownGroup() As Long
        Get
            'Check if plu on countdown style keyboard and get countdown group number
            If m_KeyType = cButton.enumKeyTypes.ePlu Then
                Return cPLUCountDownGroupsDet.FindGroupForPLU(m_KeyOffset)
            End If
            Return 0
        End Get
    End Property
    ''' <summary>
    ''' With m_UseItemDescription off, the stored text is returned unchanged. Otherwise m_KeyOffset
    ''' is used as the ID in a cache lookup chosen by key type, and that record's description is
    ''' returned. Unlisted types and failed lookups fall back to the stored text. The setter always
    ''' writes the stored text, so a later get may still return a looked-up description.
    ''' </summary>
    Public Property KeyText() As String
        Get
            If Not m_UseItemDescription Then Return m_KeyText
            Select Case m_KeyType
                Case cButton.enumKeyTypes.eAdjustmentFunctions
                    Dim rec As cAdjustmentsItem = New cAdjustments().FindCache(Me.m_KeyOffset)
                    If rec IsNot Nothing Then Return rec.Description(False) '6.06
                Case cButton.enumKeyTypes.eClerk
                    Dim rec As cClerkRec = New cClerk().FindCache(Me.m_KeyOffset)
                    If rec IsNot Nothing Then Return rec.Description
                Case cButton.enumKeyTypes.eFunctionKey
                    Dim rec As cFunctionsRec = New cFunctions().FindCache(Me.m_KeyOffset)
                    If rec IsNot Nothing Then Return rec.m_szDescription
                ' Goto and quick-service keys use the same offset to look up keyboard heads of
                ' different keyboard types.
                Case cButton.enumKeyTypes.eGotoKeyboard : Dim rec As cKeyboardHeadRec = New cKeyboardHead().FindCache(cKeyboardHeadRec.eKeyBoardType.eMainKeyboard, CInt(Me.m_KeyOffset)) : If rec IsNot Nothing Then Return rec.Description
                Case cButton.enumKeyTypes.eQuickServiceKeyboard : Dim rec As cKeyboardHeadRec = New cKeyboardHead().FindCache(cKeyboardHeadRec.eKeyBoardType.eQuickServiceKeyboard, CInt(Me.m_KeyOffset)) : If rec IsNot Nothing Then Return rec.Description
                Case cButton.enumKeyTypes.eItemGroups
                    Dim rec As cKeyboardGroupsRec = New cKeyboardGroups().FindCache(Me.m_KeyOffset)
                    If rec IsNot Nothing Then Return rec.m_szDescription
                Case cButton.enumKeyTypes.eMedia
                    Dim rec As cMediaRec = New cMedia().FindCache(Me.m_KeyOffset)
                    If rec IsNot Nothing Then Return rec.Description '6.06
                Case cButton.enumKeyTypes.eModifiers
                    Dim rec As cModifiersRec = New cModifiers().FindCache(CInt(Me.m_KeyOffset))
                    If rec IsNot Nothing Then Return rec.Description '6.06
                Case cButton.enumKeyTypes.ePlu
                    Dim rec As cPluRec = New cPlu().FindCache(Me.m_KeyOffset)
                    If rec IsNot Nothing Then
                        Dim szPrefix As String = String.Empty
                        Dim szSuffix As String = String.Empty
                        ' A modifier above 1 takes its prefix and suffix from that modifier
                        ' record, and if that record isn't found both stay empty. Otherwise the
                        ' PLU's own Modifier1 prefix and suffix apply. For example, prefix
                        ' "Large", description "Cola" and no suffix give "Large Cola".
                        If Me.m_iModifier > 1 Then
                            Dim recModifier As cModifiersRec = New cModifiers().FindCache(Me.m_iModifier)
                            If recModifier IsNot Nothing Then
                                szPrefix = recModifier.ItemPrefix
                                szSuffix = recModifier.ItemSuffix
                            End If
                        Else
                            szPrefix = rec.Modifier1Prefix
                            szSuffix = rec.Modifier1Suffix
                        End If
                        Dim szDesc As String
                        If szPrefix.Length > 0 Then szDesc = (szPrefix & " " & rec.Description) Else szDesc = rec.Description
                        If szSuffix.Length > 0 Then Return (szDesc & " " & szSuffix) Else Return szDesc
                    End If
            End Select
            Return m_KeyText
        End Get
        Set(ByVal Value As String)
            m_KeyText = Value
        End Set
    End Property
    ''' <summary>
    ''' Reads each value by column name, so column order doesn't matter here. Neither loader assigns
    ''' price, price override, price level, condiments, print group, item data or user ID, so those
    ''' keep their defaults.
    ''' </summary>
    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        m_KeyboardNo = CLng(dbRec.Fields("KeyboardNo"))
        m_KeyRow = dbRec.IntValue("KeyRow")
        m_KeyCol = dbRec.IntValue("KeyCol")
        m_KeyText = dbRec.StringValue("KeyText")
        m_KeyColour = dbRec.LongValue("KeyColour")
        m_KeyType = CType(dbRec.IntValue("KeyType"), cButton.enumKeyTypes)
        m_eTextAlignment = CType(dbRec.IntValue("TextAlignment"), CustomControl.Theme.TextAlignment) '6.02
        m_KeyOffset = dbRec.LongValue("KeyOffset")
        m_KeysRight = dbRec.IntValue("KeysRight")
        m_KeysDown = dbRec.IntValue("KeysDown")
        m_FontFamily = dbRec.StringValue("FontFamily")
        m_FontSize = CSng(dbRec.DoubleValue("FontSize"))
        ' The stored number is cast straight to the FontStyle flags, so 1 means bold, 3 bold
        ' italic and 0 regular.
        m_FontStyle = CType(dbRec.IntValue("FontBold"), FontStyle)
        m_TextColour = dbRec.LongValue("TextColour")
        m_PageNo = dbRec.IntValue("PageNo")
        m_szImageFileName = dbRec.StringValue("ImageFileName")
        m_BtnImagePos = CType(dbRec.IntValue("BtnImagePos"), CustomControl.Theme.ImagePosition)
        m_SecurityGroups = dbRec.StringValue("SecurityGroups")
        m_SecurityEnabled = dbRec.BoolValue("SecurityEnabled")
        m_ID = dbRec.LongValue("ID")
        m_ButtonGroupNo = dbRec.LongValue("ButtonGroupNo")
        m_UseItemDescription = dbRec.BoolValue("UseItemDescription")
        m_iModifier = dbRec.IntValue("Modifier")
        m_iPromptGroup = dbRec.IntValue("PromptGroup")  '6.02
    End Sub
    ''' <summary>
    ''' Reads by ordinal, so the query's column order must match positions 0 and 2 to 23. Position 1
    ''' is not read, and the keyboard number comes from the parameter instead. Numbers arrive as
    ''' Decimal and are narrowed with CInt or CLng, which round and throw OverflowException when out
    ''' of range.
    ''' </summary>
    Public Sub InitFromSqlCeResultSet(ByRef lKeyboardNo As Long, ByRef objRec As cRecordset)
        m_ID = objRec.OpenResultSetItemLong(0)
        m_KeyboardNo = lKeyboardNo
        m_KeyRow = CInt(objRec.OpenResultSetItemDecimal(2))
        m_KeyCol = CInt(objRec.OpenResultSetItemDecimal(3))
        m_KeyText = objRec.OpenResultSetItemString(4)
        m_KeyColour = CLng(objRec.OpenResultSetItemDecimal(5))
        m_KeyType = CType(CInt(objRec.OpenResultSetItemDecimal(6)), cButton.enumKeyTypes)
        m_KeyOffset = CLng(objRec.OpenResultSetItemDecimal(7))
        m_KeysRight = CInt(objRec.OpenResultSetItemDecimal(8))
        m_KeysDown = CInt(objRec.OpenResultSetItemDecimal(9))
        m_FontFamily = objRec.OpenResultSetItemString(10)
        m_FontSize = CSng(objRec.OpenResultSetItemDecimal(11))
        m_FontStyle = CType(CInt(objRec.OpenResultSetItemDecimal(12)), FontStyle)
        m_TextColour = CLng(objRec.OpenResultSetItemDecimal(13))
        m_PageNo = CInt(objRec.OpenResultSetItemDecimal(14))
        m_BtnImagePos = CType(CInt(objRec.OpenResultSetItemDecimal(15)), CustomControl.Theme.ImagePosition)
        m_SecurityGroups = objRec.OpenResultSetItemString(16)
        m_SecurityEnabled = objRec.OpenResultSetItemBool(17)
        m_szImageFileName = objRec.OpenResultSetItemString(18)
        m_ButtonGroupNo = CLng(objRec.OpenResultSetItemDecimal(19))
        m_UseItemDescription = objRec.OpenResultSetItemBool(20)
        m_eTextAlignment = CType(CInt(objRec.OpenResultSetItemDecimal(21)), CustomControl.Theme.TextAlignment) '6.02
        m_iModifier = CInt(objRec.OpenResultSetItemDecimal(22)) '6.00
        m_iPromptGroup = CInt(objRec.OpenResultSetItemDecimal(23)) '6.02
    End Sub
End Class

Public Class cKeyboardDetCache
    ''' <summary>
    ''' Keys are "ppp:rrr:ccc" strings built by AddDet, RemoveDet and FindCache.
    ''' </summary>
    Public m_CollPages As Dictionary(Of String, cKeyboardDetRec)
    Public Sub New()
        m_CollPages = New Dictionary(Of String, cKeyboardDetRec)
    End Sub
    Public Sub AddDet(ByVal objRec As cKeyboardDetRec)
        Dim szKey As String
        ' Padding gives page 2, row 5, col 12 the key "002:005:012". Values of 1000 or more keep
        ' all their digits, and -1 pads to "0-1".
        szKey = objRec.m_PageNo.ToString.PadLeft(3, "0"c) & ":" & objRec.m_KeyRow.ToString.PadLeft(3, "0"c) & ":" & objRec.m_KeyCol.ToString.PadLeft(3, "0"c)
        ' A failure inside the Try is discarded and the record is left out. A duplicate position
        ' is removed first, so the newest record wins.
        Try
            If m_CollPages.ContainsKey(szKey) = True Then m_CollPages.Remove(szKey)
            m_CollPages.Add(szKey, objRec)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' True as soon as any cached entry is a usable key, so dictionary order doesn't matter and an
    ''' empty cache gives False. Blank keys and offsets below 1 never count. When bIncExitMode is
    ''' False, a do-key whose offset is the sign-off function doesn't count either.
    ''' </summary>
    Default Public ReadOnly Property HasKeys(ByVal bIncExitMode As Boolean) As Boolean
        Get
            Dim Det As cKeyboardDetRec
            For Each kvp As KeyValuePair(Of String, cKeyboardDetRec) In m_CollPages
                Det = kvp.Value
                If Det IsNot Nothing Then
                    Dim bRtnFlag As Boolean = True
                    If bIncExitMode = False Then
                        If Det.m_KeyType = cButton.enumKeyTypes.eDoKey Then
                            If Det.m_KeyOffset = cButton.DoKeyFunctionEnum.dkSignOff Then bRtnFlag = False
                        End If
                    End If
                    If Det.m_KeyType = cButton.enumKeyTypes.eBlankKey Then bRtnFlag = False
                    ' Applies to every key type, so a key with offset 0 never makes the cache
                    ' count as having keys.
                    If Det.m_KeyOffset < 1 Then bRtnFlag = False
                    If bRtnFlag Then Return True
                End If
            Next
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Passing all three values negative clears the whole cache. Otherwise only the matching
    ''' position is removed, and a missing key is ignored. Mixed signs such as -1, 5, 5 build
    ''' "0-1:005:005", which AddDet only makes for a record on page -1.
    ''' </summary>
    Public Sub RemoveDet(ByVal lPageNo As Long, ByVal lKeyRow As Long, ByVal lKeyCol As Long)
        Dim szKey As String
        Dim bOK As Boolean = False
        szKey = lPageNo.ToString.PadLeft(3, "0"c) & ":" & lKeyRow.ToString.PadLeft(3, "0"c) & ":" & lKeyCol.ToString.PadLeft(3, "0"c)
        If lPageNo < 0 AndAlso lKeyRow < 0 AndAlso lKeyCol < 0 Then bOK = True
        If bOK = True Then
            m_CollPages.Clear()
        Else
            If m_CollPages.ContainsKey(szKey) = True Then m_CollPages.Remove(szKey)
        End If
    End Sub
    ''' <summary>
    ''' Returns Nothing when no key sits at the position. Long arguments format with the same digits
    ''' as AddDet's Integer fields, so keys match.
    ''' </summary>
    Public Function FindCache(ByVal lPageNo As Long, ByVal lKeyRow As Long, ByVal lKeyCol As Long) As cKeyboardDetRec
        Dim szKey As String
        szKey = lPageNo.ToString.PadLeft(3, "0"c) & ":" & lKeyRow.ToString.PadLeft(3, "0"c) & ":" & lKeyCol.ToString.PadLeft(3, "0"c)
        If m_CollPages.ContainsKey(szKey) Then Return m_CollPages(szKey)
        Return Nothing
    End Function
End Class
