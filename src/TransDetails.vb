' Holds per-transaction condiment-selection state for a touch keyboard. cNewCondiment keeps an
' ordered set of cCondiment lists and a current position, which callers move with SetList,
' NextList, PrevList, SetListPosFromKeyboard or CheckForNonCompleteList. Each cCondiment records
' what was sold from its buttons as pairs of a transaction item and a button key. From those pairs
' it derives the counts behind its min/max rules, and it mirrors them onto a KeyboardControl by
' depressing keys and writing the item count into pane text. cActiveCondiment carries the main
' item and keyboard context of the condiment sequence in progress, and Reset empties it.
Imports Newtonsoft.Json
Imports CustomControl
<Serializable()> _
<JsonObject(MemberSerialization.OptIn)> _
Public Class cNewCondiment
    Implements ICloneable

    ''' <summary>
    ''' Ordered cCondiment lists. Positions exposed through SetList, GetList and ListPos are
    ''' 1-based, while m_iCurrentListPos is a 0-based index into this array.
    ''' </summary>
    Private m_arrLists As ArrayList
    ''' <summary>
    ''' Zero-based index of the list being worked on. NextList and PrevList never leave it outside 0
    ''' to Count-1 on their own.
    ''' </summary>
    Private m_iCurrentListPos As Integer

    Public ReadOnly Property ListCount() As Integer
        Get
            Return m_arrLists.Count
        End Get
    End Property

    ''' <summary>
    ''' Raw 0-based position, unlike ListPos, which adds one.
    ''' </summary>
    Public ReadOnly Property ListPosition() As Integer
        Get
            Return m_iCurrentListPos
        End Get
    End Property

    Public Sub AddList(ByVal lListNo As Long, ByVal szListDescription As String, ByVal iMin As Integer, ByVal iMax As Integer, ByVal bStayDownUntilMax As Boolean)
        Dim objCondiment As New cCondiment(lListNo, szListDescription, iMin, iMax, bStayDownUntilMax)

        m_arrLists.Add(objCondiment)

        ' Every added list sends the position back to the first list, so building several lists
        ' leaves the first one current.
        m_iCurrentListPos = 0
    End Sub

    ''' <summary>
    ''' Passes the parallel key/item arrays to every list, so a sold entry is updated wherever its
    ''' key appears.
    ''' </summary>
    Public Sub ReplaceItemSold(ByVal arrOldKeys As ArrayList, ByVal arrNewItems As ArrayList)
        For iList As Integer = 0 To m_arrLists.Count - 1
            Dim objList As cCondiment = CType(m_arrLists(iList), cCondiment)

            objList.ReplaceItemSold(arrOldKeys, arrNewItems)
        Next
    End Sub

    ''' <summary>
    ''' Selects the first list whose ListNo equals the keyboard number. If none matches, it falls
    ''' back to the first list rather than keeping the old position.
    ''' </summary>
    Public Sub SetListPosFromKeyboard(ByVal lKeyboardNo As Long)
        For iList As Integer = 0 To m_arrLists.Count - 1
            If CType(m_arrLists(iList), cCondiment).ListNo = lKeyboardNo Then
                m_iCurrentListPos = iList
                Exit Sub
            End If
        Next

        m_iCurrentListPos = 0
    End Sub

    ''' <summary>
    ''' Total of each list's SoldCount. Error-corrected items are left out, and negative (void)
    ''' quantities lower the total because SoldCount keeps the sign.
    ''' </summary>
    Public ReadOnly Property AllListCount() As Long
        Get
            Dim lCount As Long = 0

            For iList As Integer = 0 To m_arrLists.Count - 1
                Dim objList As cCondiment = CType(m_arrLists(iList), cCondiment)

                If Not objList Is Nothing Then
                    lCount = lCount + objList.SoldCount
                End If
            Next

            Return lCount
        End Get
    End Property

    ''' <summary>
    ''' Returns the first list, in order, whose minimum is not yet met, and makes it current so the
    ''' caller can send the user back to it. If every list is satisfied it returns Nothing and
    ''' leaves the position unchanged.
    ''' </summary>
    Public Function CheckForNonCompleteList() As cCondiment
        Dim objSelection As cCondiment = Nothing

        For iList As Integer = 0 To m_arrLists.Count - 1
            Dim objList As cCondiment = CType(m_arrLists(iList), cCondiment)

            If Not objList.MinItemsReached Then
                m_iCurrentListPos = iList
                objSelection = objList
                Exit For
            End If

        Next

        Return objSelection
    End Function

    ''' <summary>
    ''' Takes a 1-based position and makes it current. For example, SetList(2) stores index 1 and
    ''' returns the second list. A position above Count returns Nothing without moving.
    ''' </summary>
    Public Function SetList(ByVal iListPos As Integer) As cCondiment
        If m_arrLists.Count >= iListPos Then
            m_iCurrentListPos = iListPos - 1

            Return CType(m_arrLists(m_iCurrentListPos), cCondiment)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Like SetList but read-only: it also rejects zero and negatives, and it never changes the
    ''' current position.
    ''' </summary>
    Public Function GetList(ByVal iListPos As Integer) As cCondiment
        If iListPos > 0 Then
            If m_arrLists.Count >= iListPos Then
                Return CType(m_arrLists(iListPos - 1), cCondiment)
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Advances one list. If that would pass the last list, it restores the old index and returns
    ''' False, so the caller can tell it has reached the end.
    ''' </summary>
    Public Function NextList() As Boolean
        Dim iOldPos As Integer = m_iCurrentListPos

        m_iCurrentListPos += 1

        If m_iCurrentListPos >= m_arrLists.Count Then
            m_iCurrentListPos = iOldPos

            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Mirror of NextList: stepping back from index 0 restores 0 and returns False.
    ''' </summary>
    Public Function PrevList() As Boolean
        Dim iOldPos As Integer = m_iCurrentListPos

        m_iCurrentListPos -= 1

        If m_iCurrentListPos < 0 Then
            m_iCurrentListPos = iOldPos

            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' One-based form of the current position, for display or for passing back to SetList.
    ''' </summary>
    Public ReadOnly Property ListPos() As Integer
        Get
            Return m_iCurrentListPos + 1
        End Get
    End Property

    Public ReadOnly Property CurrentCondiment() As cCondiment
        Get
            Dim objCondiment As cCondiment = Nothing

            ' The guard lets the index equal Count. In that case ArrayList indexing throws, and
            ' the catch turns it into Nothing, so callers get Nothing for an empty or out-of-range
            ' position.
            If m_arrLists.Count > 0 AndAlso m_arrLists.Count >= m_iCurrentListPos Then
                Try
                    objCondiment = CType(m_arrLists(m_iCurrentListPos), cCondiment)
                Catch ex As Exception
                    objCondiment = Nothing
                End Try
            End If

            Return objCondiment
        End Get
    End Property

    Public Sub CopyFrom(ByVal objNewCond As cNewCondiment)
        ' Replaces this object's lists with copies made by each cCondiment's Clone, then takes
        ' over the source's position.
        m_arrLists.Clear()

        Dim objCurrentCondiment As cCondiment

        For iList As Integer = 0 To objNewCond.m_arrLists.Count - 1
            objCurrentCondiment = CType(objNewCond.m_arrLists(iList), cCondiment)

            m_arrLists.Add(objCurrentCondiment.Clone)
        Next

        m_iCurrentListPos = objNewCond.m_iCurrentListPos
    End Sub

    Public Sub New()
        m_arrLists = New ArrayList
        m_iCurrentListPos = 0
    End Sub

    ''' <summary>
    ''' MemberwiseClone copies the field references, so the clone and the original share one
    ''' m_arrLists. CopyFrom is the path that builds a separate list array.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Return CType(Me.MemberwiseClone(), cNewCondiment)
    End Function
End Class

<Serializable()> _
<JsonObject(MemberSerialization.OptIn)> _
Public Class cActiveCondiment
    ''' <summary>
    ''' Set through MainPluKey, and cleared by Reset together with every other field of this class.
    ''' </summary>
    Private m_szMainPluKey As String = String.Empty
    Private m_szLastJournalKey As String = String.Empty
    ''' <summary>
    ''' Key used while an existing line is being edited. When it is non-empty, it overrides
    ''' m_szLastJournalKey on read.
    ''' </summary>
    Private m_szEditLastJournalKey As String = String.Empty
    Private m_iTotalItems As Integer
    Private m_bNonLoopCondiment As Boolean
    Private m_iItemsSold As Integer

    Private m_bSoldFrom_GroupsKeyboard As Boolean
    Private m_lSoldFrom_KeyboardNo As Long
    Private m_iSoldFrom_KeyboardPageNo As Integer
    Private m_lSoldFrom_QuickServiceKeyboardNo As Long
    Private m_lSoldFrom_NextKeyboardNo As Long
    Private m_bSetPriceFromCondiments As Boolean
    Private m_dMaxCondimentPrice As Double

    Public Sub Reset()
        m_szMainPluKey = String.Empty
        m_szLastJournalKey = String.Empty
        m_szEditLastJournalKey = String.Empty
        m_iTotalItems = 0
        m_iItemsSold = 0
        m_bSoldFrom_GroupsKeyboard = False
        m_lSoldFrom_KeyboardNo = 0
        m_iSoldFrom_KeyboardPageNo = 0
        m_lSoldFrom_QuickServiceKeyboardNo = 0
        m_lSoldFrom_NextKeyboardNo = 0
        m_bNonLoopCondiment = False
        m_dMaxCondimentPrice = 0
        m_bSetPriceFromCondiments = False
    End Sub


    Public Property MaxCondimentPrice() As Double
        Get
            Return m_dMaxCondimentPrice
        End Get
        Set(ByVal value As Double)
            m_dMaxCondimentPrice = value
        End Set
    End Property
    Public Property SetPriceFromCondiments() As Boolean
        Get
            Return m_bSetPriceFromCondiments
        End Get
        Set(ByVal value As Boolean)
            m_bSetPriceFromCondiments = value
        End Set
    End Property


    Public Property SoldFrom_GroupsKeyboard() As Boolean
        Get
            Return m_bSoldFrom_GroupsKeyboard
        End Get
        Set(ByVal value As Boolean)
            m_bSoldFrom_GroupsKeyboard = value
        End Set
    End Property

    Public Property SoldFrom_KeyboardNo() As Long
        Get
            Return m_lSoldFrom_KeyboardNo
        End Get
        Set(ByVal value As Long)
            m_lSoldFrom_KeyboardNo = value
        End Set
    End Property

    Public Property SoldFrom_KeyboardPageNo() As Integer
        Get
            Return m_iSoldFrom_KeyboardPageNo
        End Get
        Set(ByVal value As Integer)
            m_iSoldFrom_KeyboardPageNo = value
        End Set
    End Property

    Public Property SoldFrom_NextKeyboardNo() As Long
        Get
            Return m_lSoldFrom_NextKeyboardNo
        End Get
        Set(ByVal value As Long)
            m_lSoldFrom_NextKeyboardNo = value
        End Set
    End Property

    Public Property SoldFrom_QuickServiceKeyboardNo() As Long
        Get
            Return m_lSoldFrom_QuickServiceKeyboardNo
        End Get
        Set(ByVal value As Long)
            m_lSoldFrom_QuickServiceKeyboardNo = value
        End Set
    End Property

    ''' <summary>
    ''' Can go negative if ItemsSold is set above TotalItems. For example, a total of 3 with 4 sold
    ''' gives -1.
    ''' </summary>
    Public ReadOnly Property RemainingItems() As Integer
        Get
            Return m_iTotalItems - m_iItemsSold
        End Get
    End Property

    Public Property TotalItems() As Integer
        Get
            Return m_iTotalItems
        End Get
        Set(ByVal Value As Integer)
            m_iTotalItems = Value
        End Set
    End Property

    Public Property NonLoopCondiment() As Boolean
        Get
            Return m_bNonLoopCondiment
        End Get
        Set(ByVal Value As Boolean)
            m_bNonLoopCondiment = Value
        End Set
    End Property

    Public Property ItemsSold() As Integer
        Get
            Return m_iItemsSold
        End Get
        Set(ByVal Value As Integer)
            m_iItemsSold = Value
        End Set
    End Property

    ''' <summary>
    ''' Uses &gt;= so that overselling still counts as complete. For example, a total of 2 with 3
    ''' sold returns True.
    ''' </summary>
    Public ReadOnly Property Complete() As Boolean
        Get
            If m_iItemsSold >= m_iTotalItems Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Property MainPluKey() As String
        Get
            Return m_szMainPluKey
        End Get
        Set(ByVal Value As String)
            m_szMainPluKey = Value
        End Set
    End Property

    ''' <summary>
    ''' Reading prefers the edit key when one is set, but writing only updates the base key. Setting
    ''' this property therefore has no visible effect while an edit key is present.
    ''' </summary>
    Public Property LastJournalKey() As String
        Get
            If EditLastJournalKey.Length > 0 Then
                Return EditLastJournalKey
            Else
                Return m_szLastJournalKey
            End If
        End Get
        Set(ByVal Value As String)
            m_szLastJournalKey = Value
        End Set
    End Property

    Public Property EditLastJournalKey() As String
        Get
            ' Turns Nothing into an empty string, so the Length check in LastJournalKey cannot
            ' fail on an unset edit key.
            If m_szEditLastJournalKey Is Nothing Then
                m_szEditLastJournalKey = String.Empty
            End If
            Return m_szEditLastJournalKey
        End Get
        Set(ByVal Value As String)
            m_szEditLastJournalKey = Value
        End Set
    End Property

    Public Sub New()

    End Sub
End Class

<Serializable()> _
<JsonObject(MemberSerialization.OptIn)> _
Public Class cCondiment
    Implements ICloneable
    Private m_lList As Long
    Private m_szListDescription As String = String.Empty
    Private m_bStayDownUntilMax As Boolean
    Private m_iMaxItems As Integer
    Private m_iMinItems As Integer

    <Serializable()> _
    <JsonObject(MemberSerialization.OptIn)> _
    Private Class cItemsSold
        Public m_objTransItem As cTransItem
        Private m_szButtonKey As String = String.Empty

        Public ReadOnly Property ButtonKey() As String
            Get
                ' Reports a missing key as an empty string, so key comparisons always work on
                ' strings.
                If m_szButtonKey Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szButtonKey
                End If
            End Get
        End Property

        Public Sub New(ByVal objTransItem As cTransItem, ByVal szButtonKey As String)
            m_objTransItem = objTransItem
            m_szButtonKey = szButtonKey
        End Sub

        Public Sub New()

        End Sub
    End Class

    ''' <summary>
    ''' Entries in the order they were sold. AddPlu does not check for duplicates, so one button can
    ''' have several entries.
    ''' </summary>
    Private m_arrItemsSold As New ArrayList
    ''' <summary>
    ''' Set by the caller. MinItemsReached only applies the minimum when this is above zero.
    ''' </summary>
    Private m_iShownPLUSCount As Integer = 0

    ''' <summary>
    ''' Rebuilds the keyboard's pressed state from scratch. It clears every depressed key, presses
    ''' each sold button with that item's quantity, then repaints. Calling it after the sold entries
    ''' change keeps the display in step.
    ''' </summary>
    Public Sub SetKeyboard(ByVal objKeyboard As KeyboardControl)
        If Not (objKeyboard Is Nothing) Then
            objKeyboard.ClearDepressedKeys(False)

            If Not (m_arrItemsSold Is Nothing) Then
                For Each objSoldItem As cItemsSold In m_arrItemsSold
                    Dim objTransItem As cTransItem = CType(objSoldItem.m_objTransItem, cTransItem)

                    objKeyboard.SetDepressedKey(objSoldItem.ButtonKey, objTransItem.Quantity)
                Next
            End If
            objKeyboard.SafeInvalidate()
        End If
    End Sub

    Public Property ShownPLUSCount() As Integer
        Get
            Return m_iShownPLUSCount
        End Get
        Set(ByVal Value As Integer)
            m_iShownPLUSCount = Value
        End Set
    End Property

    ''' <summary>
    ''' Adds up the signed quantities of items that are not error-corrected. Unlike Used, it keeps
    ''' the sign, so void sales can make it negative.
    ''' </summary>
    Public ReadOnly Property SoldCount() As Integer
        Get
            Dim iCount As Integer = 0

            For Each objSold As cItemsSold In m_arrItemsSold
                Dim objTransItem As cTransItem = CType(objSold.m_objTransItem, cTransItem)

                If Not objTransItem.ErrorCorrected Then
                    iCount += objTransItem.Quantity
                End If
            Next

            Return iCount
        End Get
    End Property

    ''' <summary>
    ''' The loop keeps overwriting the result, so it ends with the key of the last sold item that is
    ''' not error-corrected. It returns an empty string if there is none.
    ''' </summary>
    Public ReadOnly Property LastItemKey() As String
        Get
            Dim szReturnKey As String = String.Empty
            Dim objTransItem As cTransItem

            For Each objSold As cItemsSold In m_arrItemsSold
                objTransItem = CType(objSold.m_objTransItem, cTransItem)

                If Not objTransItem.ErrorCorrected Then
                    szReturnKey = objTransItem.Key
                End If
            Next

            Return szReturnKey
        End Get
    End Property

    ''' <summary>
    ''' Finds the first entry sold from this button's condiment key and returns its transaction
    ''' item, or Nothing if the button has not been used.
    ''' </summary>
    Public Function HasSold(ByVal objKey As KeyboardControl.cButton) As cTransItem
        Dim iPos As Integer = -1

        For iItem As Integer = 0 To m_arrItemsSold.Count - 1
            If CType(m_arrItemsSold(iItem), cItemsSold).ButtonKey = objKey.CondiemntButtonKey Then
                iPos = iItem
                Exit For
            End If
        Next

        If iPos = -1 Then
            Return Nothing
        Else
            Return CType(m_arrItemsSold(iPos), cItemsSold).m_objTransItem
        End If
    End Function

    ''' <summary>
    ''' The two arrays are parallel: the item at index i in arrNewItems replaces any sold entry
    ''' whose key equals arrOldKeys(i), while the button key stays as it was.
    ''' </summary>
    Public Sub ReplaceItemSold(ByVal arrOldKeys As ArrayList, ByVal arrNewItems As ArrayList)
        For Each objSold As cItemsSold In m_arrItemsSold
            For iItemCount As Integer = 0 To arrOldKeys.Count - 1
                If objSold.m_objTransItem.Key = arrOldKeys(iItemCount) Then
                    objSold.m_objTransItem = CType(arrNewItems(iItemCount), cTransItem)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Records the sale against the button's condiment key and refreshes the count text. A sale of
    ''' quantity 1 reads "1 Item", and a count of 0 or 2 reads "0 Items" or "2 Items". It returns
    ''' False, with nothing stored, when there is no button.
    ''' </summary>
    Public Function AddPlu(ByVal objItem As cTransItem, ByVal objButton As KeyboardControl.cButton, ByVal objKeyboard As KeyboardControl) As Boolean
        If Not (objButton Is Nothing) Then
            m_arrItemsSold.Add(New cItemsSold(objItem, objButton.CondiemntButtonKey))

            If Not (objKeyboard Is Nothing) Then
                If SoldCount = 1 Then
                    objKeyboard.PaneText2 = SoldCount & " Item"
                Else
                    objKeyboard.PaneText2 = SoldCount & " Items"
                End If
            End If

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Removes only the first entry sold from this button, so a button sold twice still has one
    ''' entry left. The pane text is refreshed whether or not a match was found. The return value
    ''' says whether anything was removed.
    ''' </summary>
    Public Function RemovePlu(ByVal objKey As KeyboardControl.cButton, ByVal objKeyboard As KeyboardControl) As Boolean
        Dim iPos As Integer = -1

        If Not (objKey Is Nothing) Then
            For iItem As Integer = 0 To m_arrItemsSold.Count - 1
                If CType(m_arrItemsSold(iItem), cItemsSold).ButtonKey = objKey.CondiemntButtonKey Then
                    iPos = iItem
                    Exit For
                End If
            Next

            If iPos = -1 Then
                If Not (objKeyboard Is Nothing) Then
                    If SoldCount = 1 Then
                        objKeyboard.PaneText2 = SoldCount & " Item"
                    Else
                        objKeyboard.PaneText2 = SoldCount & " Items"
                    End If
                End If

                Return False
            Else
                m_arrItemsSold.RemoveAt(iPos)

                If Not (objKeyboard Is Nothing) Then
                    If SoldCount = 1 Then
                        objKeyboard.PaneText2 = SoldCount & " Item"
                    Else
                        objKeyboard.PaneText2 = SoldCount & " Items"
                    End If
                End If

                Return True
            End If
        Else
            Return False
        End If
    End Function

    Public ReadOnly Property ListDescription() As String
        Get
            Return m_szListDescription
        End Get
    End Property

    Public ReadOnly Property StayDownUnitMax() As Boolean
        Get
            Return m_bStayDownUntilMax
        End Get
    End Property

    Public ReadOnly Property MinItems() As Integer
        Get
            Return m_iMinItems
        End Get
    End Property

    Public ReadOnly Property MaxItems() As Integer
        Get
            Return m_iMaxItems
        End Get
    End Property

    ''' <summary>
    ''' False only when buttons are shown, a minimum is set and too few items are used. For example,
    ''' with a minimum of 2, 5 buttons shown and one item of quantity 1 used, it returns False. A
    ''' list with no shown buttons or no minimum always counts as reached.
    ''' </summary>
    Public ReadOnly Property MinItemsReached() As Boolean
        Get
            If ShownPLUSCount > 0 AndAlso MinItems > 0 AndAlso Used < MinItems Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' True when a maximum is set, it has been reached, and the list is configured to stay down
    ''' until the maximum. For example, a maximum of 3 with Used at 3 and stay-down on returns True,
    ''' and a maximum of 0 never advances.
    ''' </summary>
    Public ReadOnly Property AutoAdvanceList() As Boolean
        Get
            If MaxItems > 0 AndAlso Used >= MaxItems AndAlso StayDownUnitMax Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Counts quantities like SoldCount, but the step below returns the absolute value, so min/max
    ''' checks treat void sales by their size. For example, quantities of -1 and -2 give 3.
    ''' </summary>
    Public ReadOnly Property Used() As Integer
        Get
            Dim iUsed As Integer = 0
            Dim objTransItem As cTransItem

            For Each objItems As cItemsSold In m_arrItemsSold
                objTransItem = CType(objItems.m_objTransItem, cTransItem)

                If Not objTransItem.ErrorCorrected Then
                    iUsed += objTransItem.Quantity
                End If
            Next

            If iUsed < 0 Then   'sold as void quantity
                iUsed = iUsed * -1
            End If

            Return iUsed
        End Get
    End Property

    Public ReadOnly Property ListNo() As Long
        Get
            Return m_lList
        End Get
    End Property

    Public Sub New(ByVal lListNo As Long, ByVal szListDescription As String, ByVal iMin As Integer, ByVal iMax As Integer, ByVal bStayDownUntilMax As Boolean)
        m_lList = lListNo
        m_iMaxItems = iMax
        m_iMinItems = iMin
        m_szListDescription = szListDescription
        m_bStayDownUntilMax = bStayDownUntilMax
    End Sub

    Public Sub New()

    End Sub

    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' A shallow copy: the clone refers to the same m_arrItemsSold as the source, so sales
        ' added to one are seen by the other.
        Return Me.MemberwiseClone()
    End Function
End Class

''' <summary>
''' Plain holder of an offset, a quantity, a value and a media type, with no behaviour of its own.
''' </summary>
Public Class cTotals
    Public lOffset As Long
    Public dQty As Double = 0
    Public dValue As Double = 0
    Public eMediaType As cMediaRec.eNumMediaTypes
End Class

''' <summary>
''' Plain holder of three clerk IDs, filled and read elsewhere.
''' </summary>
Public Class cClerkUsageResut
    Public m_lLastClerkID As Long
    Public m_lFirstClerkID As Long
    Public m_lMostClerkID As Long
End Class

<Serializable()> _
<JsonObject(MemberSerialization.OptIn)> _
Public Class cSeatInfo
    Private m_iSeatNo As Integer
    Private m_szName As String

    ''' <summary>
    ''' A stored non-empty name wins. Otherwise the name is built from the seat number: seat 0 gives
    ''' "For Table", and seat 3 gives "Seat No: 3".
    ''' </summary>
    Public Property SeatName() As String
        Get
            If Not (m_szName Is Nothing) AndAlso m_szName.Length > 0 Then
                Return m_szName
            Else
                If SeatNo = 0 Then
                    Return "For Table"
                Else
                    Return "Seat No: " & SeatNo
                End If
            End If
        End Get
        Set(ByVal Value As String)
            m_szName = Value
        End Set
    End Property

    Public ReadOnly Property SeatNo() As Integer
        Get
            Return m_iSeatNo
        End Get
    End Property

    Public Sub New(ByVal iSeatNum As Integer)
        m_szName = String.Empty
        m_iSeatNo = iSeatNum
        m_szName = String.Empty
    End Sub

    ''' <summary>
    ''' Leaves the seat number at 0, so SeatName reads "For Table" until a name is set.
    ''' </summary>
    Public Sub New()
        m_szName = String.Empty
    End Sub
End Class

<Serializable()> _
<JsonObject(MemberSerialization.OptIn)> _
Public Class cDocumentReference
    Implements ICloneable
    Public ClientId As String = ""
    Public StoreNumber As String = ""
    Public TerminalNumber As String = ""
    Public DocumentType As Integer = 0
    Public DocumentCreateDate As Date
    Public DocumentNumber As String = ""
    Public DocumentNumberSeries As String = ""

    'Fiscal reporting data
    Public FiscalDocumentNumber As String = ""
    Public DocumentGuid As String = ""
    Public DocumentId As String = ""
    Public DocumentBookDate As Date
    Public FiscalDocumentStartTime As Long
    Public FiscalDocumentRevision As Long

    Public PositionNumber As Long

    ''' <summary>
    ''' Declared first, eNotProcessed is the default value of ProcessedState on a new reference.
    ''' </summary>
    Enum eProcessedState
        eNotProcessed
        eProcessedOK
        eError
    End Enum

    Public ProcessedState As eProcessedState

    Public Qty As Integer
    Public TotalValue As Decimal
    Public BaseNetValue As Double
    Public BaseGrossValue As Decimal
    Public BaseTaxValue As Double

    Public CorrectionStatus As cTransItem.eCorrectionType

    Public BusinessTransactionType As Integer
    Public ItemType As Integer
    Public AllocationGroup As String = ""
    Public VatIdentification As Long
    Public VatPercent As Double

    Public NetValue As Double
    Public GrossValue As Decimal
    Public TaxValue As Double

    ''' <summary>
    ''' Every field is a value type or a string, so this shallow copy can be changed without
    ''' affecting the source.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Return Me.MemberwiseClone
    End Function
End Class
