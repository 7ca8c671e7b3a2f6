''' <summary>
''' Describes the StockTakingTransferLocations table to the cRecordset base, with the same columns
''' and index as cStockTakingLocations but its own Shared definitions. Its pickers work the same
''' way: the combo lists every code except an optional excluded one, and the list view shows only
''' rows with a code and Allowed set. The first instance builds the field and index collections, and
''' later instances reuse them.
''' </summary>
Public Class cStockTakingTransferLocations
    Inherits cRecordset

    Public Sub New()
        TableName = "StockTakingTransferLocations"

        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6)
            AddField("Location", cFieldInfo.enumdbFieldType.nVarCharField, 0, 5, False, "")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 50, False, "")
            AddField("Allowed", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "")
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            Dim szParts() As String = {"Location"}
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

    ''' <summary>
    ''' Adds one combo item per row, ordered by Location, holding code and description, with the
    ''' code as ItemData; Allowed is ignored here.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx2, ByVal szExcludeLocation As String)
        Dim objItem As CustomControl.ComboBoxExItem
        objCombo.Items.Clear()
        objCombo.AddCol(1, 125)
        objCombo.AddCol(2, 400)
        If Open("SELECT Location,Description FROM " & Me.TableName & " ORDER BY Location", True) Then
            Do While EOF = False
                Dim bAdd As Boolean = True

                ' Matching is case-insensitive, and an empty exclusion code keeps every row.
                If szExcludeLocation.Length > 0 AndAlso StringValue("Location").ToLower = szExcludeLocation.ToLower Then bAdd = False
                If bAdd Then
                    objItem = New CustomControl.ComboBoxExItem
                    objItem(1) = StringValue("Location")
                    objItem(2) = StringValue("Description")
                    objItem.ItemData = StringValue("Location")
                    objCombo.Items.Add(objItem)
                End If
                MoveNext()
            Loop
        End If
        Close()
    End Sub

    Public Sub InitRoundedListView(ByRef objView As CustomControl.RoundedListview)
        Dim objItem As CustomControl.RoundedListview.RoundedListViewItem
        Dim szOrderByField As String

        objView.ClearItems()

        objView.ShowHeaders = True
        objView.AddCol(1, 1, "LocationX", StringAlignment.Near, "Location")
        objView.AddCol(2, 1, "XXXXXXXXXXXXXXXXXXXXXXX", StringAlignment.Near, "Description")
        objView.ItemPadding = 12

        szOrderByField = "Location"

        If Open("SELECT * FROM " & Me.TableName & " ORDER BY " & szOrderByField, True) Then
            Do While Not EOF
                ' Only rows with a non-empty code and Allowed set reach the list view.
                If StringValue(szOrderByField).Length > 0 AndAlso BoolValue("Allowed") Then
                    objItem = New CustomControl.RoundedListview.RoundedListViewItem
                    objItem(1, 1) = StringValue(szOrderByField)
                    objItem(2, 1) = StringValue("Description")
                    objItem.ItemData = StringValue(szOrderByField)
                    objView.AddItem(objItem)
                End If
                MoveNext()
            Loop
            Close()
        End If
    End Sub

End Class
