''' <summary>
''' Describes the StockTakingCategories table (key ID, integer Category, Description) to the
''' cRecordset base and fills a rounded list view from it. The first instance builds the Shared
''' field and index collections, and every later instance returns those same collections through the
''' overridden FieldInfo and IndexInfo properties. InitRoundedListView reads all rows ordered by
''' Category.
''' </summary>
Public Class cStockTakingCategories
    Inherits cRecordset

    Public Sub New()
        TableName = "StockTakingCategories"

        ' These collections are Shared, so only the first instance fills them; changing a
        ' definition here changes it for every instance.
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6)
            AddField("Category", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 50, False, "")
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            Dim szParts() As String = {"Category"}
            AddIndex(1, szParts)
        End If

    End Sub

    Private Shared m_FieldInfo As cCollection ' Collection of field definitions.
    Private Shared m_CollProgramInfo As cCollection ' Collection of program info
    Private Shared m_CollIndexes As cCollection

    Private Shared m_Cache As Hashtable = Nothing

    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property

    Public Overrides Sub UpdateCache()
        'No caching of data .. need to make it up to date
    End Sub

    Public Overrides ReadOnly Property ProgramInfo() As cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property

    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property

    Public Sub InitRoundedListView(ByRef objView As CustomControl.RoundedListview)
        Dim objItem As CustomControl.RoundedListview.RoundedListViewItem
        Dim szOrderByField As String

        objView.ClearItems()

        objView.ShowHeaders = True
        objView.AddCol(1, 1, "CategoryX", StringAlignment.Near, "Category")
        objView.AddCol(2, 1, "XXXXXXXXXXXXXXXXXXXXXXX", StringAlignment.Near, "Description")
        objView.ItemPadding = 12

        szOrderByField = "Category"

        If Open("SELECT * FROM " & Me.TableName & " ORDER BY " & szOrderByField, True) Then
            Do While Not EOF
                ' Rows whose Category is zero or below are skipped. ItemData holds the category
                ' number so a selected item leads back to its row.
                If LongValue(szOrderByField) > 0 Then
                    objItem = New CustomControl.RoundedListview.RoundedListViewItem
                    objItem(1, 1) = LongValue(szOrderByField)
                    objItem(2, 1) = StringValue("Description")
                    objItem.ItemData = LongValue(szOrderByField)
                    objView.AddItem(objItem)
                End If
                MoveNext()
            Loop
            Close()
        End If
    End Sub

    Public Class cCatRec
        Public m_lCategory As Long
        Public m_szDescription As String
    End Class

End Class
