' Declares the StockTakingSubCategories table, which maps a main category number to its numbered
' sub categories with descriptions, and fills combo boxes from it. Both InitCombo overloads query
' the rows of one main category ordered by sub category number. Each may prepend a placeholder row
' with value 0 and stores the sub category number as each item's ItemData. The second overload
' also drops numbers absent from a caller-supplied list. The schema lists are Shared and built by
' the first constructor.
Imports CustomControl

Public Class cStockTakingSubCategories
    Inherits cRecordset

    ''' <summary>
    ''' Clears the combo and lists every sub category of lMainCat. szNoneText must not be Nothing.
    ''' An empty string leaves out the placeholder row; otherwise that row carries 0 in both its
    ''' first column and ItemData.
    ''' </summary>
    Public Sub InitCombo(ByVal lMainCat As Long, ByRef objCombo As ComboBoxEx2, ByVal szNoneText As String)
        Dim obj As ComboBoxExItem

        objCombo.Items.Clear()

        objCombo.AddCol(1, 25)
        objCombo.AddCol(2, 400)
        If szNoneText.Length > 0 Then
            obj = New ComboBoxExItem
            obj.Item(1) = 0
            obj.Item(2) = szNoneText
            obj.ItemData = 0
            objCombo.Items.Add(obj)
        End If

        ' lMainCat is a number, so it goes into the SQL without quotes.
        If Me.Open("SELECT SubCategory,Description FROM " & Me.TableName & " Where Category = " & lMainCat & " ORDER BY SubCategory", True) Then
            Do While Me.EOF = False
                obj = New ComboBoxExItem
                obj.Item(1) = Me.IntValue("SubCategory")
                obj.Item(2) = Me.StringValue("Description")
                obj.ItemData = Me.IntValue("SubCategory")
                objCombo.Items.Add(obj)
                Me.MoveNext()
            Loop
        End If

        ' Close runs whether or not Open succeeded.
        Me.Close()

    End Sub

    Public Sub InitCombo(ByVal lMainCat As Long, ByVal arrSubCats As SortedList, ByRef objCombo As ComboBoxEx2, ByVal szNoneText As String)
        Dim obj As ComboBoxExItem

        objCombo.Items.Clear()

        objCombo.AddCol(1, 25)
        objCombo.AddCol(2, 400)
        If szNoneText.Length > 0 Then
            obj = New ComboBoxExItem
            obj.Item(1) = 0
            obj.Item(2) = szNoneText
            obj.ItemData = 0
            objCombo.Items.Add(obj)
        End If

        ' A row is kept only if its sub category number is a key of arrSubCats. The lookup uses
        ' the Long read from the row, so the list's keys are expected to be Long values. A list
        ' keyed 1 and 4 yields just those two rows, after any placeholder.
        If Me.Open("SELECT SubCategory,Description FROM " & Me.TableName & " Where Category = " & lMainCat & " ORDER BY SubCategory", True) Then
            Do While Me.EOF = False
                ' Only add if entry exists in the sorted list
                If arrSubCats.ContainsKey(Me.LongValue("SubCategory")) Then
                    obj = New ComboBoxExItem
                    obj.Item(1) = Me.IntValue("SubCategory")
                    obj.Item(2) = Me.StringValue("Description")
                    obj.ItemData = Me.IntValue("SubCategory")
                    objCombo.Items.Add(obj)
                End If
                Me.MoveNext()
            Loop
        End If

        Me.Close()

    End Sub

    Private Shared m_FieldInfo As cCollection

    Private Shared m_CollProgramInfo As cCollection

    Private Shared m_CollIndexes As cCollection
    Private Shared m_Cache As Hashtable = Nothing

    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property

    Public Overrides Sub UpdateCache()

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


    Public Sub New()
        Me.TableName = "StockTakingSubCategories"

        ' The lists are Shared and built only while Nothing, so only the first construction fills
        ' them.
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
        End If
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)

            ' Category Type - Drinks, Draught, Wine etc - basic groupings
            AddField("Category", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "")


            ' Sub Cat Type - Spirits, Liquers inside the major category of drinks
            AddField("SubCategory", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "")

            ' Description - Spirits, Liqueurs etc etc
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 50, False, "")


        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            ' Indexed on Category alone, the column both InitCombo overloads filter on.
            AddIndex(1, New String() {"Category"}, False)
        End If

    End Sub

    ''' <summary>
    ''' Plain holder for one row's category, sub category and description.
    ''' </summary>
    Public Class cSubCatRec
        Public m_lCategory As Long                ' Main Category : Drinks/Draught/Wine etc
        Public m_lSubCategory As Long           ' Sub category eg : Spirits/Liqueurs inside the Drinks Main Category
        Public m_szDescription As String        ' Items description
    End Class
End Class
