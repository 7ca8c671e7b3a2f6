''' <summary>
''' Keeps an ordered list of items with string keys in two ArrayLists, where the key at each index
''' belongs to the item at the same index. Every add, insert and removal touches both lists so the
''' pairing holds. Keys are not unique: AddItem appends duplicates, and key lookups through
''' Contains, Item, the default property and Remove use IndexOf, so they act on the first match.
''' InitArrays recreates either list if it is Nothing before most members use it. Index reads differ
''' on a bad index: GetKey throws, while Item(Integer) returns Nothing.
''' </summary>
<Serializable()> Public Class cCollection
    Private m_arrKeys As ArrayList
    Private m_arrItems As ArrayList

    Public Sub New()
        m_arrKeys = New ArrayList
        m_arrItems = New ArrayList
    End Sub

    ''' <summary>
    ''' Appends the pair even when objKey is already present, so key lookups keep finding the
    ''' earlier item. A Nothing key is stored as given.
    ''' </summary>
    Public Sub AddItem(ByVal objKey As String, ByVal objItem As Object)
        InitArrays()
        If Not objKey Is Nothing Then
            If m_arrKeys.Contains(objKey) Then
                ' Duplicate
            End If
        End If
        m_arrKeys.Add(objKey)
        m_arrItems.Add(objItem)
    End Sub

    Private Sub InitArrays()
        '-----------------------------------------------------------------------------------------------
        ' Initialise arrays
        '-----------------------------------------------------
        If m_arrKeys Is Nothing Then m_arrKeys = New ArrayList
        If m_arrItems Is Nothing Then m_arrItems = New ArrayList
    End Sub

    ''' <summary>
    ''' Inserts after the last key equal to objInsertAfterKey, because the loop keeps overwriting
    ''' iIndex on each match. For example, with keys A, A, B, inserting after A finds index 1 and
    ''' places the new pair at 2, just before B. When no key matches, the pair is appended.
    ''' </summary>
    Public Sub AddItemAfter(ByVal objKey As String, ByVal objItem As Object, ByVal objInsertAfterKey As Object)
        '-----------------------------------------------------------------------------------------------
        ' Add an item after a given key
        '-----------------------------------------------------
        Dim iIndex As Int64 = -1
        Dim iLoop As Integer

        InitArrays()
        For iLoop = 0 To m_arrKeys.Count - 1
            If m_arrKeys.Item(iLoop) = objInsertAfterKey Then iIndex = iLoop
        Next

        If iIndex > -1 Then
            iIndex = iIndex + 1
            m_arrKeys.Insert(CInt(iIndex), objKey)
            m_arrItems.Insert(CInt(iIndex), objItem)
        Else
            m_arrKeys.Add(objKey)
            m_arrItems.Add(objItem)
        End If
    End Sub

    ''' <summary>
    ''' Empties both lists in place; any exception from Clear is swallowed.
    ''' </summary>
    Public Sub Clear()
        '-----------------------------------------------------------------------------------------------
        ' Clear arrays
        '-----------------------------------------------------
        If Not m_arrKeys Is Nothing Then
            Try
                m_arrKeys.Clear()
            Catch ex As Exception
            End Try
        End If
        If Not m_arrItems Is Nothing Then
            Try
                m_arrItems.Clear()
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Throws for an index outside the key list, unlike Item(Integer).
    ''' </summary>
    Public Function GetKey(ByVal iIndex As Integer) As Object
        '-----------------------------------------------------------------------------------------------
        ' Return key at a given index
        '-----------------------------------------------------
        If Not m_arrKeys Is Nothing Then
            Return m_arrKeys.Item(iIndex)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Replaces only the key and leaves the item at that index unchanged; an out-of-range index is
    ''' ignored.
    ''' </summary>
    Public Sub SetKey(ByVal iindex As Integer, ByVal szKey As String)
        '-----------------------------------------------------------------------------------------------
        ' Update a key
        '-----------------------------------------------------
        If Not m_arrKeys Is Nothing Then
            Try
                m_arrKeys.Item(iindex) = szKey
            Catch ex As Exception
            End Try
        End If
    End Sub


    Public Function Contains(ByVal objKey As String) As Boolean
        '-----------------------------------------------------------------------------------------------
        ' Return true if a given key exists
        '-----------------------------------------------------
        InitArrays()
        Return m_arrKeys.Contains(objKey)
    End Function

    ''' <summary>
    ''' Get returns the first item whose key matches, or Nothing. Set overwrites the first match or
    ''' appends a new pair, and a Nothing key always appends because the Contains check is skipped.
    ''' </summary>
    Default Public Property GetItem(ByVal szKey As String) As Object
        '-----------------------------------------------------------------------------------------------
        ' Return a given item 
        '-----------------------------------------------------
        Get
            Dim iIndex As Int64

            InitArrays()
            iIndex = m_arrKeys.IndexOf(szKey)
            If iIndex > -1 Then
                Return m_arrItems.Item(CInt(iIndex))
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As Object)
            Dim iIndex As Integer = -1
            InitArrays()
            If Not szKey Is Nothing Then
                If m_arrKeys.Contains(szKey) Then
                    iIndex = m_arrKeys.IndexOf(szKey)
                End If
            End If
            If iIndex = -1 Then
                m_arrKeys.Add(szKey)
                m_arrItems.Add(value)
            Else
                m_arrItems.Item(iIndex) = value
            End If
        End Set
    End Property

    Public Function Item(ByVal objKey As String) As Object
        '-----------------------------------------------------------------------------------------------
        ' Return item given key
        '-----------------------------------------------------
        Dim iIndex As Int64

        InitArrays()
        iIndex = m_arrKeys.IndexOf(objKey)
        If iIndex > -1 Then
            Return m_arrItems.Item(CInt(iIndex))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing rather than throwing for a negative or too-large index.
    ''' </summary>
    Public Function Item(ByVal iIndex As Integer) As Object
        '-----------------------------------------------------------------------------------------------
        ' Return a given index
        '-----------------------------------------------------
        InitArrays()
        Dim objResult As Object = Nothing
        If iIndex > -1 Then
            Try
                objResult = m_arrItems.Item(iIndex)
            Catch ex As Exception
            End Try

        End If

        Return objResult
    End Function

    Public Function Count() As Int64
        '-----------------------------------------------------------------------------------------------
        ' Return a count of items in collection
        '-----------------------------------------------------
        If Not m_arrItems Is Nothing Then
            Return m_arrItems.Count
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Returns the live internal list, not a copy; adding to or removing from it without the same
    ''' change through Keys breaks the index pairing.
    ''' </summary>
    Public Function Items() As ArrayList
        '-----------------------------------------------------------------------------------------------
        ' Return all items
        '-----------------------------------------------------
        InitArrays()
        Return m_arrItems
    End Function

    ''' <summary>
    ''' Same live list caution as Items applies to the keys.
    ''' </summary>
    Public Function Keys() As ArrayList
        '-----------------------------------------------------------------------------------------------
        ' Return a collection of keys
        '-----------------------------------------------------
        InitArrays()
        Return m_arrKeys
    End Function

    ''' <summary>
    ''' Removes only the first pair whose key matches and reports whether one was found; later
    ''' duplicates stay.
    ''' </summary>
    Public Function Remove(ByVal objKey As String) As Boolean
        '-----------------------------------------------------------------------------------------------
        ' Remove a given item
        '-----------------------------------------------------
        Dim iIdx As Int64

        If Not m_arrKeys Is Nothing Then
            iIdx = m_arrKeys.IndexOf(objKey)
        Else
            iIdx = -1
        End If

        If iIdx > -1 Then
            If Not m_arrItems Is Nothing Then
                m_arrItems.RemoveAt(CInt(iIdx))
            End If
            If Not m_arrKeys Is Nothing Then
                m_arrKeys.RemoveAt(CInt(iIdx))
            End If

            Return True
        Else
            Return False
        End If
    End Function
End Class
