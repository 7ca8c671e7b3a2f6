' Maps the StockTakingUnits table onto cRecordset. Each row is a unit name with a type and a
' factor, and these rows are used to convert quantities between units of one type, to format a
' size with its unit and to fill a unit picker. Unit data for conversion is read through a shared
' Hashtable cache keyed by the upper-cased unit name. Cache loads it on first use and calls
' UpdateCache for each row. InitCombo queries the table directly while Convert uses only the
' cache, so the two can differ until the cache is rebuilt. The schema and index collections are
' Shared and are built once by the first constructor.
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports CustomControl

Public Class cStockTakingUnits
	Inherits cRecordset

    ''' <summary>
    ''' In-memory copy of one unit row. In Convert, m_dFactor scales a size to a base that all units
    ''' of the same m_szUnitType share.
    ''' </summary>
    Public Class cUnitsRec
        Public m_szUnitName As String
        Public m_dFactor As Double
        Public m_szUnitType As String

        Public Sub New()
            Return
        End Sub

        Public Sub InitFromDataBase(rst As cRecordset)
            m_szUnitName = rst.StringValue("UnitName")
            m_dFactor = rst.DoubleValue("Factor")
            m_szUnitType = rst.StringValue("UnitType")

        End Sub

    End Class

    ''' <summary>
    ''' m_dResult holds the converted quantity. m_bError can be set with an empty m_szError when a
    ''' unit is unknown.
    ''' </summary>
    Public Class cConvertResult
        Public m_bError As Boolean
        Public m_dResult As Double
        Public m_szError As String
    End Class
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property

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
        TableName = "StockTakingUnits"

        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection()
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection()

            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)

            AddField("UnitName", cFieldInfo.enumdbFieldType.nVarCharField, 0, 32, False, "")
            AddField("UnitType", cFieldInfo.enumdbFieldType.StringField, 0, 1, False, "")
            AddField("Factor", cFieldInfo.enumdbFieldType.NumericField, 5, 12, False, "")
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection()

            Dim FieldNames() As String = {"UnitName"}

            ' Index 1 covers UnitName, the same column the cache is keyed by.
            AddIndex(1, FieldNames, True)

        End If

    End Sub


    ''' <summary>
    ''' Sizes of 0 and 1 are left out, so only the unit shows: 1,"L" gives "L". Other sizes come
    ''' before the unit, with spaces around the optional separator: 2.5,"L","x" gives "2.5 x L", and
    ''' without a separator it gives "2.5 L". TrimEnd drops the trailing space when szUnit is empty,
    ''' so 3,"" gives "3".
    ''' </summary>
    Public Function FormatUnit(ByVal dSize As Double, ByVal szUnit As String, Optional ByVal sSeperator As String = "") As String
        Dim szRet As String = ""

        If (dSize = 0) Then
            szRet = ""
        ElseIf dSize = 1 Then
            szRet = ""

        Else
            szRet = dSize.ToString()

            szRet = szRet & " "

            If sSeperator.Length <> 0 Then
                szRet = szRet & sSeperator
                szRet = szRet & " "
            End If
        End If


        szRet &= szUnit
        szRet = szRet.TrimEnd()

        Return szRet

    End Function

    ''' <summary>
    ''' Turns dQty packs of dFromSize szFromUnit into a count of dToSize szToUnit by bringing both
    ''' sizes to their type's base, as the formula below shows.
    ''' </summary>
    Public Function Convert(ByVal dQty As Double, ByVal dFromSize As Double, ByVal szFromUnit As String, ByVal dToSize As Double, ByVal szToUnit As String) As cConvertResult
        Dim Ret As New cConvertResult()
        Ret.m_szError = String.Empty


        ' A zero quantity returns a result of 0 with no error, without checking that either unit
        ' exists.
        If dQty = 0 Then
            Return Ret      ' early return.. saves unit checking..
        End If


        Dim szToType As String = ""
        Dim dToFactor As Double
        Dim szFromType As String = ""
        Dim dFromFactor As Double

        Dim cRec As cUnitsRec = FindCache(szFromUnit)
        If Not (cRec Is Nothing) Then
            szFromType = cRec.m_szUnitType
            dFromFactor = cRec.m_dFactor
        End If

        cRec = FindCache(szToUnit)
        If Not (cRec Is Nothing) Then
            szToType = cRec.m_szUnitType
            dToFactor = cRec.m_dFactor
        End If

        ' A unit missing from the cache, or cached with an empty UnitType, sets m_bError with no
        ' message and passes dQty through unchanged.
        If szToType = "" Or szFromType = "" Then ' If either not found!
            Ret.m_bError = True
            Ret.m_dResult = dQty
        ElseIf (szToType <> szFromType) Then
            Ret.m_szError = "Unit Types Not Compatible: " & szFromUnit & " <> " & szToUnit
            Ret.m_bError = True
        Else

            ' (dQty* dFromSize*dFromFactor) /(dtoSize*dToFactor)

            Dim dBaseQty As Double
            Dim dTotalConversion As Double


            ' For example, 2 of size 6 with factor 0.5 into size 1 with factor 1: base 3, target
            ' 1, so the result is 3*2/1 = 6.
            dBaseQty = dFromSize * dFromFactor
            dTotalConversion = dToSize * dToFactor

            ' A zero target size or factor yields 0 instead of dividing and is not flagged as an
            ' error.
            If dTotalConversion = 0.0 Then
                Ret.m_dResult = 0.0
            Else
                Ret.m_dResult = dBaseQty * dQty / dTotalConversion
            End If

        End If

        Return Ret

    End Function

    ''' <summary>
    ''' Lists unit names in a single column, limited to the type of szUnitName when that unit is in
    ''' the table, then selects szUnitName.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As ComboBoxEx2, ByVal szNoneText As String, ByVal szUnitName As String)
        objCombo.Items.Clear()
        objCombo.AddCol(1, 600)


        Dim szType As String = String.Empty

        ' Finds the current unit's type first. Single quotes are doubled so the name can sit
        ' inside the SQL string literal.
        If Open("SELECT * FROM " & TableName & " Where UnitName = '" & Replace(szUnitName, "'", "''") & "'", True) Then
            If Not EOF Then
                szType = StringValue("UnitType")
            End If
        End If
        Close()


        Dim SelItem As ComboBoxExItem
        If szNoneText.Length > 0 Then

            SelItem = New ComboBoxExItem()

            SelItem(1) = szNoneText
            SelItem.ItemData = 0
            objCombo.Items.Add(SelItem)
        End If
        Dim szQry As String

        ' When no type was found, for example for an empty or unknown name, every unit is listed.
        If szType.Length > 0 Then
            szQry = "Select * From " & TableName & " Where UnitType = '" & Replace(szType, "'", "''") & "' Order By UnitName"
        Else
            szQry = "Select * From " & TableName & " Order By UnitName"
        End If


        Dim bFound As Boolean = False

        If Open(szQry, True) Then


            While Not (EOF)

                SelItem = New ComboBoxExItem()

                ' Names are shown and stored upper-cased, and the match against szUnitName ignores
                ' case.
                SelItem(1) = StringValue("UnitName").ToUpper()
                SelItem.ItemData = StringValue("UnitName").ToUpper()
                objCombo.Items.Add(SelItem)

                If StringValue("Unitname").ToLower() = szUnitName.ToLower() Then
                    bFound = True
                End If
                MoveNext()
            End While

        End If
        Close()

        ' A name that is not in the list is still appended, so the current value stays selectable.
        If bFound = False AndAlso szUnitName.Length > 0 Then

            SelItem = New ComboBoxExItem()
            SelItem(1) = szUnitName.ToUpper()
            SelItem.ItemData = szUnitName.ToUpper()
            objCombo.Items.Add(SelItem)
        End If

        objCombo.SelectedItemData = szUnitName
    End Sub


#Region "Static Recordset Cache"
    ''' <summary>
    ''' Shared by every instance, with unit names in upper case as keys.
    ''' </summary>
    Private Shared m_Cache As Hashtable = Nothing

    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return StringValue("UnitName").ToUpper()
        End Get
    End Property
    Public Overrides Sub DeleteCacheRec()
        Dim szKey As String = StringValue("UnitName")
        If Not m_Cache Is Nothing Then
            If m_Cache.ContainsKey(szKey.ToUpper()) Then
                m_Cache.Remove(szKey.ToUpper())
            End If
        End If
    End Sub
    ''' <summary>
    ''' Reuses an existing cUnitsRec for the same name, so objects already handed out see the
    ''' refreshed values.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim szKey As String = StringValue("UnitName")
        If m_Cache Is Nothing Then m_Cache = New Hashtable()
        If Not m_Cache Is Nothing Then
            Dim rec As cUnitsRec
            If m_Cache.ContainsKey(szKey.ToUpper()) Then
                rec = DirectCast(m_Cache(szKey.ToUpper()), cUnitsRec)
            Else
                rec = New cUnitsRec()
                m_Cache.Add(szKey.ToUpper(), rec)
            End If
            rec.InitFromDataBase(Me)
        End If
    End Sub
    ''' <summary>
    ''' Clears the existing Hashtable in place and reloads every row. If Open fails, the cache stays
    ''' empty, and FindCache does not retry because m_Cache is no longer Nothing.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If
        If Open("Select * from " & TableName & " Order By Unitname", True) Then
            While Not EOF
                UpdateCache()
                MoveNext()
            End While
        End If
        Close()
    End Sub
    ''' <summary>
    ''' Trims and upper-cases the name before the lookup, so " l " finds the entry stored as "L".
    ''' Returns Nothing when the name is absent.
    ''' </summary>
    Public Function FindCache(ByVal szUnitName As String) As cUnitsRec

        If m_Cache Is Nothing Then
            Cache()
        End If
        szUnitName = Trim(szUnitName)
        If m_Cache.ContainsKey(szUnitName.ToUpper()) Then
            Return DirectCast(m_Cache(szUnitName.ToUpper()), cUnitsRec)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns a shallow copy. Entries can be changed by the caller without affecting the shared
    ''' table, but the cUnitsRec objects are shared.
    ''' </summary>
    Public Function GetCache() As Hashtable

        If m_Cache Is Nothing Then
            Cache()
        End If
        If Not m_Cache Is Nothing Then
            Return DirectCast(m_Cache.Clone(), Hashtable)

        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the entries ordered by upper-cased unit name, or Nothing when the cache is empty.
    ''' </summary>
    Public ReadOnly Property SortedCache() As SortedList
        Get
            Dim Return_Obj As SortedList = Nothing
            Dim hTable As Hashtable = GetCache()
            If hTable Is Nothing = False Then
                Dim DicEnum As IDictionaryEnumerator = hTable.GetEnumerator
                Do While DicEnum.MoveNext
                    Dim i As DictionaryEntry = DirectCast(DicEnum.Current, DictionaryEntry)
                    If Return_Obj Is Nothing Then Return_Obj = New SortedList
                    Return_Obj.Add(i.Key, i.Value)
                Loop
            End If
            Return Return_Obj
        End Get
    End Property
#End Region
End Class
