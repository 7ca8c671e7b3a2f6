' Declares the StockTakingRecipies table's columns and index, plus a plain record class for one
' recipe. The constructor fills the Shared schema lists only on first construction, and the
' overridden IndexInfo, ProgramInfo and FieldInfo properties hand those lists back. UpdateCache is
' overridden with an empty body, so the cache-update step does nothing for this table.
Imports CustomControl

Public Class cStockTakingRecipies
    Inherits cRecordset

    ''' <summary>
    ''' Shared across all instances, so every recordset of this class reports the same schema.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection

    Private Shared m_CollProgramInfo As cCollection

    Private Shared m_CollIndexes As cCollection
    Private Shared m_Cache As Hashtable = Nothing

    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property

    ''' <summary>
    ''' The body is empty, so updating the cache for a recipe row has no effect.
    ''' </summary>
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
        Me.TableName = "StockTakingRecipies"

        ' Each list is built only while still Nothing, so later constructions just set TableName.
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
        End If
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("Location", cFieldInfo.enumdbFieldType.nVarCharField, 0, 5, False, "")
            AddField("RecipieNo", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 70, False, "")
            AddField("Barcode", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "")

            AddField("Inuse", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "")
            AddField("PortionPrice", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "")
            AddField("PortionQty", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "")
            AddField("Margin", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "")
            AddField("KeyRecipe", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "")
            AddField("RecipeGroup", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "")
            AddField("Locked", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "")
            AddField("Status", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "")
            AddField("TaxNo", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "")

            AddField("PortionUnit", cFieldInfo.enumdbFieldType.nVarCharField, 0, 25, False, "")
            AddField("PortionYield", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "")

            AddField("Category", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "")

        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            ' A single index on Location plus RecipieNo; no other column of this table is indexed.
            AddIndex(1, New String() {"Location", "RecipieNo"}, False)
        End If

    End Sub

    ''' <summary>
    ''' Plain holder with one field per table column and no load method of its own; TaxNo, an Int
    ''' column, is held here as a Long.
    ''' </summary>
    Public Class cRecipieRec
        Public m_szLocation As String           ' Stock Location
        Public m_lRecipe As Long                ' Recipe number
        Public m_szDescription As String
        Public m_dPortionPrice As Double        ' Profit portion price
        Public m_dPortionQty As Double
        Public m_dMargin As Double
        Public m_bKeyRecipe As Boolean
        Public m_lRecipeGroup As Long
        Public m_bLocked As Boolean
        Public m_bInUse As Boolean
        Public m_iStatus As Integer             ' Status Definately Recipe / Possible recipe
        Public m_szBarcode As String
        Public m_lTaxNo As Long

        Public m_szPortionUnit As String        ' What unit of measure is the portion size i.e. Grams/Ml etc etc
        Public m_dPortionYield As Double        ' Total size of the completed portion i.e. how much soup is in the bowl
        Public m_lCategory As Long              ' the category this recipie belongs to
    End Class


End Class
