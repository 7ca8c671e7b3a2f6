''' <summary>
''' Stores grouped settings as rows of the GlobalSettings table, where each row carries a group
''' number (RecordType), a field number within that group (FieldNo) and a text value (ItemValue).
''' Typed wrapper classes expose each group and also drive a generic setup form. All rows are loaded
''' into a shared Hashtable holding one cGlobalSetting per group, which FindCache fills on first use
''' through Cache and UpdateCache. GetInterFace wraps a group's cached object in a per-group
''' subclass whose field definitions tie each field number to a label and a form control; LoadRecord
''' lays those controls out and fills them, MapValues copies edits back into the cache, and
''' SaveRecord rewrites the group's rows through cGlobalSetting.Update. Because every wrapper shares
''' the cached object, property setters change the cache at once and reach the table only when
''' Update runs.
''' </summary>
Public Class cGlobalSettings
    Inherits cRecordset


#Region "Low Level Data Handling"
    ''' <summary>
    ''' Shared metadata collections, created once by the first constructed instance and then
    ''' returned by the overriding properties below for every later instance.
    ''' </summary>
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

    ''' <summary>
    ''' Every instance gets the table name, but the program, field and index descriptions are built
    ''' only while each shared collection is still Nothing, so the Add calls run once and later
    ''' instances reuse the same collections.
    ''' </summary>
    Public Sub New()
        Me.TableName = "GlobalSettings"

        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection()
            Me.AddProg(cProgramItems.enumProgramOptions.eGlobalSettings, "Global Settings", "frmGlobalSettings", 0, True, False, False, True, False, False, True, False, String.Empty, False, String.Empty)
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection()
            ' Columns: the key, then RecordType (the group), FieldNo (the position within the
            ' group, which the wrapper classes use as the key of their field definitions) and
            ' ItemValue, which holds every value as text of up to 254 characters whatever its
            ' logical type.
            Me.AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            Me.AddField("RecordType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "RecordType")
            Me.AddField("FieldNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "FieldNo")
            Me.AddField("ItemValue", cFieldInfo.enumdbFieldType.nVarCharField, 0, 254, False, "ItemValue")
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection()
            Me.AddIndex(1, New String() {"RecordType"}, False)

        End If
    End Sub

    ''' <summary>
    ''' Applies one received line as an insert or update of a single row. The line must split into
    ''' exactly one value per entry of arrFields, matched by position. RecordType and FieldNo are
    ''' taken from those values to locate the row. An empty line, a count mismatch or more than one
    ''' matching row leaves the table untouched.
    ''' </summary>
    Public Overrides Sub DecodeRenvaDexLine(ByVal arrFields As System.Collections.ArrayList, ByVal objProgram As cRecordset.cProgInfo, ByVal szLine As String)
        Dim arrValues As String()
        Dim szVal As String


        If szLine Is Nothing OrElse szLine.Length = 0 Then
            Exit Sub
        End If

        ' For example, a line of four values separated by Chr(3) splits into a four-element array,
        ' and it is accepted only when arrFields also has four entries.
        arrValues = szLine.Split(Chr(3))
        szVal = String.Empty

        If arrValues.Length <> arrFields.Count Then Exit Sub

        Dim objField As cFieldInfo
        Dim i As Integer
        Dim szValue As String

        ' Both lookup values are fetched from the received values by field name, so the row match
        ' does not depend on where RecordType and FieldNo sit in the line.
        Dim iRecordType As Integer = cUtilities.StringToInt(GetRecievedFieldVal("RecordType", arrValues, arrFields))
        Dim iFieldNo As Integer = cUtilities.StringToInt(GetRecievedFieldVal("FieldNo", arrValues, arrFields))

        If Me.Open("Select * From " & Me.TableName & " WHERE RecordType=" & iRecordType & " AND FieldNo=" & iFieldNo, False) Then
            ' Rows are expected to be unique per RecordType and FieldNo; when several match,
            ' nothing is written rather than picking one of them.
            If Me.RecordCount > 1 Then
                'Need to be careful here
                Me.Close()
                Exit Sub
            End If

            ' No matching row means the line brings a new setting, so a new record is started;
            ' otherwise the found row is edited in place.
            If Me.EOF Then
                Me.AddNew()
            Else
                Me.Edit()
            End If

            ' Every received value is written to the column named by its field entry, in the order
            ' the field list gives, including RecordType and FieldNo themselves.
            For i = 0 To arrFields.Count - 1
                objField = CType(arrFields.Item(i), cFieldInfo)
                If objField IsNot Nothing Then
                    szValue = arrValues(i)
                    Select Case objField.Type

                        Case cFieldInfo.enumdbFieldType.BitField
                            ' Bit fields become True only for the exact text "1"; "0", "true" or
                            ' an empty value all store False.
                            If arrValues(i) = "1" Then
                                Fields(objField.FieldName) = True
                            Else
                                Fields(objField.FieldName) = False
                            End If

                        Case Else
                            Fields(objField.FieldName) = szValue
                    End Select
                End If
            Next

            Me.Update()
        End If

        ' Close runs whether or not Open succeeded, so the same instance is ready for the next
        ' line.
        Me.Close()
    End Sub

#End Region

#Region "Specific to this file"

    ''' <summary>
    ''' Display label for a settings group; any value outside the four named groups, including
    ''' eUNKNOWN, yields "Unknown".
    ''' </summary>
    Public Shared Function GetInterfaceDesc(ByVal eType As eGlobalSettingsType) As String
        Select Case eType
            Case eGlobalSettingsType.eRearDisplay
                Return "Rear Display"
            Case eGlobalSettingsType.eScreenSaver
                Return "Screen Saver"
            Case eGlobalSettingsType.eCashDrawer
                Return "Cash Drawer"
            Case eGlobalSettingsType.eCurrency
                Return "Currency"
            Case Else
                Return "Unknown"
        End Select
    End Function


    ''' <summary>
    ''' Group numbers stored in the RecordType column and used as keys of the shared cache;
    ''' GetInterFace gives each named value its own wrapper class.
    ''' </summary>
    Public Enum eGlobalSettingsType
        eUNKNOWN = 0
        eRearDisplay = 1
        eScreenSaver = 2
        eCashDrawer = 3
        eCurrency = 4

    End Enum

    ''' <summary>
    ''' Fills the list view with one row per settings group, in the fixed order rear display, screen
    ''' saver, cash drawer, currency; the filter and path arguments play no part. Each row shows the
    ''' group label in its second text column and carries the group value as ItemData, so a selected
    ''' row identifies its group.
    ''' </summary>
    Public Overloads Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
        objView.ClearItems()
        Dim objIt As New CustomControl.RoundedListview.RoundedListViewItem

        objIt.ItemText(1, 1) = String.Empty
        objIt.ItemText(2, 1) = GetInterfaceDesc(eGlobalSettingsType.eRearDisplay)
        objIt.ItemData = eGlobalSettingsType.eRearDisplay
        objView.AddItem(objIt)

        objIt = New CustomControl.RoundedListview.RoundedListViewItem
        objIt.ItemText(1, 1) = String.Empty
        objIt.ItemText(2, 1) = GetInterfaceDesc(eGlobalSettingsType.eScreenSaver)
        objIt.ItemData = eGlobalSettingsType.eScreenSaver
        objView.AddItem(objIt)

        objIt = New CustomControl.RoundedListview.RoundedListViewItem
        objIt.ItemText(1, 1) = String.Empty
        objIt.ItemText(2, 1) = GetInterfaceDesc(eGlobalSettingsType.eCashDrawer)
        objIt.ItemData = eGlobalSettingsType.eCashDrawer
        objView.AddItem(objIt)


        objIt = New CustomControl.RoundedListview.RoundedListViewItem
        objIt.ItemText(1, 1) = String.Empty
        objIt.ItemText(2, 1) = GetInterfaceDesc(eGlobalSettingsType.eCurrency)
        objIt.ItemData = eGlobalSettingsType.eCurrency
        objView.AddItem(objIt)

    End Sub

    Private Shared m_objInterface As cGlobalSettingsRec = Nothing

    ''' <summary>
    ''' Empties the cached field entries of one group. The group object itself stays in the shared
    ''' cache, so a later FindCache returns it empty instead of rereading the table; only a full
    ''' Cache call reloads the rows.
    ''' </summary>
    Public Overloads Sub DeleteCache(ByVal eType As cGlobalSettings.eGlobalSettingsType)
        FindCache(eType).DeleteCache()
    End Sub


    ''' <summary>
    ''' Returns a wrapper for the group's cached settings. Every wrapper built for the same group
    ''' holds the same cGlobalSetting object, so values set through one are seen by the others
    ''' before anything is saved. Groups without a dedicated class get the base wrapper, which has
    ''' no field definitions and so places no fields in LoadRecord.
    ''' </summary>
    Public Overloads Function GetInterFace(ByVal eType As eGlobalSettingsType) As cBaseGlobalSettingsRec


        Dim objRec As cBaseGlobalSettingsRec = Nothing

        Dim objSetting As cGlobalSetting
        objSetting = FindCache(eType)


        Select Case eType
            Case eGlobalSettingsType.eRearDisplay
                objRec = New cRearDisplaySettings(objSetting)
            Case eGlobalSettingsType.eScreenSaver
                objRec = New cScreenSaverSettings(objSetting)
            Case eGlobalSettingsType.eCashDrawer
                objRec = New cCashDrawerSettings(objSetting)
            Case eGlobalSettingsType.eCurrency
                objRec = New cCurrencySettings(objSetting)
            Case Else
                objRec = New cBaseGlobalSettingsRec(objSetting)
        End Select

        Return objRec
    End Function

    ''' <summary>
    ''' Shared cache of all groups, keyed by eGlobalSettingsType with cGlobalSetting values; Cache
    ''' or UpdateCache creates it, and every instance sees the same table.
    ''' </summary>
    Private Shared m_Cache As Hashtable = Nothing


    ''' <summary>
    ''' One group's values in memory, keyed by field number, together with the code that writes the
    ''' whole group back. Every value is kept as text, and the typed properties convert on the way
    ''' in and out.
    ''' </summary>
    Public Class cGlobalSetting

        Public m_eType As eGlobalSettingsType
        ''' <summary>
        ''' Field number (Integer) mapped to its cGlobalSettingsRec; at most one record per field
        ''' number.
        ''' </summary>
        Public m_arrData As Hashtable

        Public Sub New()
            m_arrData = New Hashtable

        End Sub


        ''' <summary>
        ''' Stores a record under its field number and replaces any record already there, so when
        ''' the table holds two rows with the same FieldNo the one loaded last wins.
        ''' </summary>
        Public Sub AddRec(ByVal objRec As cGlobalSettingsRec)
            If m_arrData.ContainsKey(objRec.m_iFieldNo) Then
                m_arrData.Remove(objRec.m_iFieldNo)
            End If
            m_arrData.Add(objRec.m_iFieldNo, objRec)
        End Sub


        Public Sub DeleteCache()
            m_arrData.Clear()
        End Sub

        ''' <summary>
        ''' Rewrites the group's rows. Every row of this RecordType is deleted first, then one row
        ''' is written for each cached entry whose text is not empty, so entries with empty text are
        ''' removed from the table rather than saved as blanks. The result is the outcome of the
        ''' last row written: it is False when the delete fails, and also when no entry had text to
        ''' write.
        ''' </summary>
        Public Function Update() As Boolean
            'Delete then change

            Dim objrec As New cGlobalSettings
            objrec.IgnoreUpdateCache = True
            Dim bReturn As Boolean = False

            Dim bOK As Boolean = objrec.Execute("Delete From GlobalSettings Where RecordType = " & m_eType, True)

            If Not bOK OrElse m_arrData Is Nothing Then
                Return False
            End If

            ' The loop runs over a clone of the Hashtable, so changes to m_arrData while rows are
            ' written cannot disturb the enumeration; the record objects are the same ones the
            ' original holds.
            For Each objkey As DictionaryEntry In CType(m_arrData.Clone, Hashtable)

                Dim objData As cGlobalSettingsRec = objkey.Value

                If objData Is Nothing OrElse objData.m_szData Is Nothing OrElse objData.m_szData.Length = 0 Then
                    Continue For
                End If
                ' After the delete this query normally finds nothing and a new row is added; the
                ' Edit branch covers a row that is still present for this field number.
                If objrec.Open("Select * From GlobalSettings Where RecordType = " & m_eType & " AND FieldNo=" & objData.m_iFieldNo, False) Then
                    If objrec.EOF Then
                        objrec.AddNew()
                        objrec.Fields("RecordType") = m_eType
                        objrec.Fields("FieldNo") = objData.m_iFieldNo
                    Else
                        objrec.Edit()
                    End If

                    objrec.Fields("ItemValue") = objData.m_szData
                    bReturn = objrec.Update()

                End If
                ' Close runs even when Open failed, before the next entry reuses the same
                ' recordset.
                objrec.Close()
            Next

            Return bReturn
        End Function

        ''' <summary>
        ''' Default property giving the text of one field number. Reading an absent field gives an
        ''' empty string; writing to an absent field creates and adds its record, which is how new
        ''' fields enter the group.
        ''' </summary>
        Default Public Property StringField(ByVal iNo As Integer) As String
            Get
                If m_arrData.ContainsKey(iNo) Then
                    Dim objRec As cGlobalSettingsRec = CType(m_arrData.Item(iNo), cGlobalSettingsRec)
                    If Not objRec Is Nothing Then
                        Return objRec.m_szData

                    End If
                End If

                Return String.Empty
            End Get
            Set(ByVal value As String)
                Dim objRec As cGlobalSettingsRec
                If m_arrData.ContainsKey(iNo) Then
                    objRec = CType(m_arrData.Item(iNo), cGlobalSettingsRec)
                    If objRec Is Nothing Then
                        objRec = New cGlobalSettingsRec
                        objRec.m_iFieldNo = iNo
                    End If
                Else
                    objRec = New cGlobalSettingsRec
                    objRec.m_iFieldNo = iNo
                    m_arrData.Add(iNo, objRec)

                End If
                objRec.m_szData = value


            End Set
        End Property

        ''' <summary>
        ''' Reads a field as Long by converting its stored text; an absent field gives 0, and so
        ''' does text that does not convert, such as "abc", through the caught exception. Writing
        ''' stores the number's text, so 1234 becomes "1234".
        ''' </summary>
        Public Property LongField(ByVal iNo As Integer) As Long
            Get
                If m_arrData.ContainsKey(iNo) Then
                    Dim objRec As cGlobalSettingsRec = CType(m_arrData.Item(iNo), cGlobalSettingsRec)
                    If Not objRec Is Nothing Then
                        Dim l As Long = 0

                        Try
                            l = CType(objRec.m_szData, Long)
                        Catch ex As Exception
                            l = 0
                        End Try

                        Return l

                    End If
                End If

                Return 0
            End Get
            Set(ByVal value As Long)
                Dim objRec As cGlobalSettingsRec
                If m_arrData.ContainsKey(iNo) Then
                    objRec = CType(m_arrData.Item(iNo), cGlobalSettingsRec)
                    If objRec Is Nothing Then
                        objRec = New cGlobalSettingsRec
                        objRec.m_iFieldNo = iNo

                    End If
                Else
                    objRec = New cGlobalSettingsRec
                    objRec.m_iFieldNo = iNo
                    m_arrData.Add(iNo, objRec)

                End If
                objRec.m_szData = CType(value, String)

            End Set
        End Property

        ''' <summary>
        ''' Works like LongField but for Integer, and empty text returns 0 without trying the
        ''' conversion. For example, "7" gives 7, while "", "x" and a value too large for Integer
        ''' such as "3000000000" all give 0.
        ''' </summary>
        Public Property IntField(ByVal iNo As Integer) As Integer
            Get
                If m_arrData.ContainsKey(iNo) Then
                    Dim objRec As cGlobalSettingsRec = CType(m_arrData.Item(iNo), cGlobalSettingsRec)
                    If Not objRec Is Nothing Then
                        Dim l As Integer = 0

                        If Not String.IsNullOrEmpty(objRec.m_szData) Then
                            Try
                                l = CType(objRec.m_szData, Integer)
                            Catch ex As Exception
                                l = 0
                            End Try
                        End If

                        Return l

                    End If
                End If

                Return 0
            End Get
            Set(ByVal value As Integer)
                Dim objRec As cGlobalSettingsRec
                If m_arrData.ContainsKey(iNo) Then
                    objRec = CType(m_arrData.Item(iNo), cGlobalSettingsRec)
                    If objRec Is Nothing Then
                        objRec = New cGlobalSettingsRec
                        objRec.m_iFieldNo = iNo

                    End If
                Else
                    objRec = New cGlobalSettingsRec
                    objRec.m_iFieldNo = iNo
                    m_arrData.Add(iNo, objRec)

                End If
                objRec.m_szData = CType(value, String)

            End Set
        End Property

        ''' <summary>
        ''' A colour is stored as the decimal text of its ToArgb value and rebuilt with
        ''' Color.FromArgb on reading. An absent field reads as Color.Black, but a present field
        ''' with empty or unconvertible text reads as FromArgb(0), which has zero alpha.
        ''' </summary>
        Public Property ColorField(ByVal iNo As Integer) As Color
            Get
                If m_arrData.ContainsKey(iNo) Then
                    Dim objRec As cGlobalSettingsRec = CType(m_arrData.Item(iNo), cGlobalSettingsRec)
                    If Not objRec Is Nothing Then
                        Dim l As Long

                        Dim ret As Color


                        If Not String.IsNullOrEmpty(objRec.m_szData) Then
                            Try
                                l = CType(objRec.m_szData, Long)
                            Catch ex As Exception
                                l = 0
                            End Try
                        End If

                        Try
                            ret = Color.FromArgb(l)
                        Catch ex As Exception

                        End Try

                        Return ret

                    End If
                End If

                Return Color.Black
            End Get
            Set(ByVal value As Color)
                Dim objRec As cGlobalSettingsRec
                If m_arrData.ContainsKey(iNo) Then
                    objRec = CType(m_arrData.Item(iNo), cGlobalSettingsRec)
                    If objRec Is Nothing Then
                        objRec = New cGlobalSettingsRec
                        objRec.m_iFieldNo = iNo

                    End If
                Else
                    objRec = New cGlobalSettingsRec
                    objRec.m_iFieldNo = iNo
                    m_arrData.Add(iNo, objRec)

                End If
                ' For example, Color.Black is written as "-16777216", its ARGB value with 255 in
                ' the alpha byte.
                objRec.m_szData = CType(value.ToArgb, String)

            End Set
        End Property

    End Class

    ''' <summary>
    ''' One field's value: its number within the group and its text exactly as kept in ItemValue.
    ''' </summary>
    Public Class cGlobalSettingsRec
        Public m_iFieldNo As Integer
        Public m_szData As String

    End Class


    ''' <summary>
    ''' Returns the cached group for eType and loads the whole table on first use. A group with no
    ''' rows, or whose cache entry is Nothing, gets a new empty cGlobalSetting that is added to the
    ''' cache, so repeated calls for the same type return the same object until Cache runs again.
    ''' </summary>
    Public Function FindCache(ByVal eType As eGlobalSettingsType) As cGlobalSetting
        Dim objRec As cGlobalSetting = Nothing

        If m_Cache Is Nothing Then
            Cache()
        End If

        If Not m_Cache Is Nothing AndAlso m_Cache.ContainsKey(eType) Then
            objRec = CType(m_Cache(eType), cGlobalSetting)
        End If

        If objRec Is Nothing Then
            If m_Cache.ContainsKey(eType) Then
                m_Cache.Remove(eType)
            End If
            objRec = New cGlobalSetting()
            objRec.m_eType = eType
            m_Cache.Add(eType, objRec)
        End If

        Return objRec
    End Function


    ''' <summary>
    ''' Rebuilds the shared cache from every row of the table. The existing Hashtable is cleared
    ''' rather than replaced, and each row found is passed to UpdateCache, which creates new group
    ''' objects. Any cGlobalSetting already handed to a wrapper is therefore no longer in the cache
    ''' after this runs.
    ''' </summary>
    Public Overrides Sub Cache()

        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If

        If Me.Find("", True) Then
            While Not Me.EOF
                UpdateCache()
                Me.MoveNext()
            End While
        End If

        'close the recordset that we opened by calling Find!
        Me.Close()

    End Sub

    ''' <summary>
    ''' Folds the current row into the cache: its RecordType selects or creates the group, and its
    ''' FieldNo and ItemValue become one record that replaces any record with the same field number.
    ''' It relies on the recordset being positioned on a row, as Cache ensures for each row in turn.
    ''' </summary>
    Public Overrides Sub UpdateCache()

        Dim etype As eGlobalSettingsType = CType(Me.IntValue("RecordType"), eGlobalSettingsType) 'The key
        Dim objCache As cGlobalSetting
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        End If

        If Not m_Cache Is Nothing Then
            If m_Cache.ContainsKey(etype) Then
                objCache = CType(m_Cache(etype), cGlobalSetting)
            Else
                objCache = New cGlobalSetting
                objCache.m_eType = etype
                m_Cache.Add(etype, objCache)
            End If

            Dim objRec As New cGlobalSettingsRec

            objRec.m_szData = Me.StringValue("ItemValue")
            objRec.m_iFieldNo = Me.LongValue("FieldNo")


            objCache.AddRec(objRec)


        End If

    End Sub



#End Region

#Region "Specific INI Files"

    ''' <summary>
    ''' Base wrapper around one group's cGlobalSetting that links field definitions to form
    ''' controls. Subclasses declare their fields with AddFieldDef in their constructors, and the
    ''' form registers its controls with AddControl. LoadRecord then places and fills the controls,
    ''' and SaveRecord copies them back and writes the group.
    ''' </summary>
    Public Class cBaseGlobalSettingsRec
        Protected m_objRec As cGlobalSetting
        ''' <summary>
        ''' Registered controls keyed by lower-case control name.
        ''' </summary>
        Public m_arrControl As Hashtable
        ''' <summary>
        ''' Field definitions keyed by field number; the SortedList keeps them in ascending order,
        ''' which fixes the top-to-bottom layout in LoadRecord.
        ''' </summary>
        Public m_arrFieldDefs As System.Collections.SortedList

        ''' <summary>
        ''' Registers a control and its label under the control's name in lower case, so later
        ''' lookups ignore case. A Nothing control, or one with an empty name, is not registered; a
        ''' second control with the same name makes Hashtable.Add throw.
        ''' </summary>
        Public Sub AddControl(ByVal lblLabel As Windows.Forms.Label, ByVal objControl As Control)
            Dim objControlRec As New cControlRec
            objControlRec.m_lblLabel = lblLabel
            objControlRec.m_objControl = objControl

            Dim szKey As String = String.Empty

            If Not objControl Is Nothing Then
                szKey = objControl.Name
            End If

            If szKey.Length > 0 Then
                m_arrControl.Add(szKey.ToLower, objControlRec)
            End If
        End Sub

        ''' <summary>
        ''' Case-insensitive lookup of a registered control; returns Nothing for a name that was
        ''' never registered.
        ''' </summary>
        Public Function GetControl(ByVal txtName As String) As cControlRec
            Dim objControlRec As cControlRec = Nothing
            If m_arrControl.ContainsKey(txtName.ToLower) Then
                objControlRec = CType(m_arrControl(txtName.ToLower), cControlRec)
            End If

            Return objControlRec

        End Function


#Region "Setup"

        ''' <summary>
        ''' Controls whether LoadRecord shows the control registered as btntest (any case), and the
        ''' caption it gets.
        ''' </summary>
        Dim m_bWantTestButton As Boolean
        Dim m_szTextButtonText As String = "Test"

        Public Property WantTestButton() As Boolean
            Get
                Return m_bWantTestButton
            End Get
            Set(ByVal value As Boolean)
                m_bWantTestButton = value
            End Set
        End Property

        Public Property TextButtonText() As String
            Get
                Return m_szTextButtonText
            End Get
            Set(ByVal value As String)
                m_szTextButtonText = value
            End Set
        End Property

        ''' <summary>
        ''' Kind of form control a field uses; LoadRecord combines it with a per-kind counter to
        ''' choose the control.
        ''' </summary>
        Public Enum eNumControlType
            eNone = 0
            eInputBox = 1
            eComboBox = 2
            eFlagsControl = 3
            eColourPicker = 4
        End Enum

        ''' <summary>
        ''' How a field's value moves between cache and control: eText through StringField and
        ''' TextValue, eLong through LongField and LongValue, with colour pickers read back through
        ''' ColorField.
        ''' </summary>
        Public Enum eNumFieldType
            eNone = 0
            eText = 1
            eLong = 2
        End Enum

        ''' <summary>
        ''' Description of one field: its position (also its field number), type, label, width in
        ''' pixels, maximum characters, password masking, control kind, items for combos or flag
        ''' texts, default text and combo column widths.
        ''' </summary>
        Public Class cFieldDef
            Public m_iPos As Integer
            Public m_eFieldType As eNumFieldType
            Public m_szLabel As String
            Public m_iScreenWidth As Integer
            Public m_iMaxChars As Integer
            Public m_bPassword As Boolean
            Public m_eControlType As eNumControlType
            Public m_objControl As cControlRec
            Public m_arrComboItems As ArrayList 'For combo boxes
            Public m_arrComboColWidths As ArrayList
            Public m_szDefaultVal As String

            ''' <summary>
            ''' Never returns Nothing; an unset default reads as an empty string.
            ''' </summary>
            Public Property DefaultString() As String
                Get
                    If Not m_szDefaultVal Is Nothing Then
                        Return m_szDefaultVal

                    End If

                    Return String.Empty
                End Get
                Set(ByVal value As String)
                    m_szDefaultVal = value
                End Set
            End Property
        End Class

        ''' <summary>
        ''' A registered control with its optional label; value access depends on the control's
        ''' actual type.
        ''' </summary>
        Public Class cControlRec
            Public m_lblLabel As System.Windows.Forms.Label
            Public m_objControl As Windows.Forms.Control

            Public Sub HideControl()
                If Not m_lblLabel Is Nothing Then
                    m_lblLabel.Visible = False
                End If

                If Not m_objControl Is Nothing Then
                    m_objControl.Visible = False
                End If
            End Sub

            Public Sub ShowControl()
                If Not m_lblLabel Is Nothing Then
                    m_lblLabel.Visible = True
                End If

                If Not m_objControl Is Nothing Then
                    m_objControl.Visible = True
                End If
            End Sub

            ''' <summary>
            ''' InputBox and fsButton give their Text; ComboBoxEx gives the first column, Item(1),
            ''' of the selected item, or empty text when nothing is selected; any other control
            ''' gives empty text. Only InputBox and fsButton accept a new value, and assignments to
            ''' other controls are ignored.
            ''' </summary>
            Public Property TextValue() As String
                Get
                    If TypeOf m_objControl Is CustomControl.InputBox Then
                        Return CType(m_objControl, CustomControl.InputBox).Text
                    End If

                    If TypeOf m_objControl Is CustomControl.ComboBoxEx Then
                        Dim objItem As CustomControl.ComboBoxExItem = CType(CType(m_objControl, CustomControl.ComboBoxEx).SelectedItem, CustomControl.ComboBoxExItem)
                        If Not objItem Is Nothing Then
                            Return objItem.Item(1)
                        End If
                        Return String.Empty
                    End If

                    If TypeOf m_objControl Is CustomControl.fsButton Then
                        Return CType(m_objControl, CustomControl.fsButton).Text
                    End If
                    Return String.Empty
                End Get
                Set(ByVal value As String)
                    If TypeOf m_objControl Is CustomControl.InputBox Then
                        CType(m_objControl, CustomControl.InputBox).Text = value
                    ElseIf TypeOf m_objControl Is CustomControl.fsButton Then
                        CType(m_objControl, CustomControl.fsButton).Text = value
                    End If

                End Set
            End Property

            ''' <summary>
            ''' InputBox gives its LongValue, ComboBoxEx the LongItemData of the selected item (0
            ''' when none is selected), FlagsControl its Flag, and ColorPicker the ARGB number of
            ''' its colour, which ColorField later turns back into the same colour. Only an InputBox
            ''' accepts a new value, written as decimal text.
            ''' </summary>
            Public Property LongValue() As Long
                Get
                    If TypeOf m_objControl Is CustomControl.InputBox Then
                        Return CType(m_objControl, CustomControl.InputBox).LongValue
                    End If

                    If TypeOf m_objControl Is CustomControl.ComboBoxEx Then
                        Dim objItem As CustomControl.ComboBoxExItem = CType(CType(m_objControl, CustomControl.ComboBoxEx).SelectedItem, CustomControl.ComboBoxExItem)
                        If Not objItem Is Nothing Then
                            Return objItem.LongItemData
                        End If
                        Return 0
                    End If

                    If TypeOf m_objControl Is CustomControl.FlagsControl Then
                        Return CType(m_objControl, CustomControl.FlagsControl).Flag

                    End If

                    If TypeOf m_objControl Is CustomControl.ColorPicker Then
                        Return CType(m_objControl, CustomControl.ColorPicker).Color.ToArgb()

                    End If
                    Return 0
                End Get
                Set(ByVal value As Long)
                    If TypeOf m_objControl Is CustomControl.InputBox Then
                        CType(m_objControl, CustomControl.InputBox).Text = CType(value, String)
                    End If

                End Set
            End Property

            ''' <summary>
            ''' Applies length, mask and password options to InputBox controls only; for combo boxes
            ''' and colour pickers the call changes nothing.
            ''' </summary>
            Public Sub SetInputBoxParams(ByVal iInputLen As Integer, ByVal eMask As CustomControl.InputBox.MaskOptions, ByVal bPassword As Boolean)
                If TypeOf m_objControl Is CustomControl.InputBox Then
                    CType(m_objControl, CustomControl.InputBox).MaxLength = iInputLen
                    CType(m_objControl, CustomControl.InputBox).PopupType = eMask
                    CType(m_objControl, CustomControl.InputBox).ISPassword = bPassword
                ElseIf TypeOf m_objControl Is CustomControl.ComboBoxEx Then
                ElseIf TypeOf m_objControl Is CustomControl.ColorPicker Then
                End If
            End Sub
        End Class


#End Region

#Region "Init And Load"

        Public Overridable Sub SetDefaults(ByRef comDropDown1 As CustomControl.ComboBoxEx, ByRef comDropDown2 As CustomControl.ComboBoxEx, ByRef txtDoubleVal1 As CustomControl.InputBox, ByRef txtStringVal1 As CustomControl.InputBox, ByRef FlagsControl1 As CustomControl.FlagsControl)

        End Sub

        ''' <summary>
        ''' Only the form's direct child controls are hidden; hiding a container also hides whatever
        ''' it holds.
        ''' </summary>
        Public Overridable Sub InitSetupScreen(ByVal objForm As System.Windows.Forms.Form)
            For Each objControl As Control In objForm.Controls
                objControl.Visible = False
            Next
        End Sub

#End Region


        ''' <summary>
        ''' Subclass constructors call this first, so the control table and field list exist before
        ''' their AddFieldDef calls. objrec may be Nothing, and every use of m_objRec in this class
        ''' checks for that.
        ''' </summary>
        Public Sub New(ByVal objrec As cGlobalSetting)
            MyBase.New()
            m_objRec = objrec
            m_arrControl = New Hashtable()
            m_arrFieldDefs = New SortedList
        End Sub

        ''' <summary>
        ''' Adds one field definition keyed by iPos; when that position is already defined, the new
        ''' definition is dropped and the first one stays.
        ''' </summary>
        Public Sub AddFieldDef(ByVal iPos As Integer,
                               ByVal eFieldtype As eNumFieldType,
                               ByVal szLabel As String, ByVal iScreenWidth As Integer,
                               ByVal iMaxChars As Integer, ByVal bPassword As Boolean,
                               ByVal eControlType As eNumControlType,
                               ByVal arrComboItems As ArrayList,
                               ByVal szDefaultVal As String,
                               ByVal arrComboColWidths As ArrayList)
            Dim objField As New cFieldDef
            objField.m_iPos = iPos
            objField.m_eFieldType = eFieldtype
            objField.m_szLabel = szLabel
            objField.m_iScreenWidth = iScreenWidth
            objField.m_iMaxChars = iMaxChars
            objField.m_bPassword = bPassword
            objField.m_eControlType = eControlType
            objField.m_arrComboItems = arrComboItems
            objField.DefaultString = szDefaultVal
            objField.m_arrComboColWidths = arrComboColWidths

            If Not m_arrFieldDefs.ContainsKey(iPos) Then
                m_arrFieldDefs.Add(iPos, objField)
            End If

        End Sub


        ''' <summary>
        ''' Lays out and fills the form for this group and always returns True. All registered
        ''' controls are hidden first. Each field definition, in ascending field number, then takes
        ''' the next control of its kind by name (txtStringVal1, comCombo1, Flags1, txtColourVal1,
        ''' then 2, 3 and so on, in any case). The control is placed with its label, loaded with the
        ''' stored value and shown.
        ''' </summary>
        Public Overridable Function LoadRecord(ByVal objForm As System.Windows.Forms.Form, ByVal eType As eGlobalSettingsType) As Boolean

            If Not m_arrControl Is Nothing AndAlso m_arrControl.Count > 0 Then
                For Each objkey As DictionaryEntry In m_arrControl
                    CType(objkey.Value, cControlRec).HideControl()
                Next
            End If


            ' The first row starts 40 pixels down; labels sit at x=20 and are 180 wide, and
            ' controls start at x=206 (20+180+6). Each row moves down by the control's height plus
            ' 2, so two 20-pixel input boxes land at 40 and 62.
            Dim iTop As Integer = 40
            Dim iInputCount As Integer = 1 'Control names
            Dim iCombocount As Integer = 1
            Dim iFlagsCount As Integer = 1
            Dim iColourCount As Integer = 1

            Dim iStartLeft As Integer = 20

            Dim iLabelWidth As Integer = 180

            For Each objkey As DictionaryEntry In m_arrFieldDefs
                Dim objfielddef As cFieldDef = CType(objkey.Value, cFieldDef)
                Dim objcontrol As cControlRec = Nothing

                Select Case objfielddef.m_eControlType
                    Case eNumControlType.eInputBox
                        ' A counter advances only after a control is found, so if txtstringval2 is
                        ' not registered, every later input field also looks for txtstringval2 and
                        ' is skipped.
                        objcontrol = GetControl("txtstringval" & iInputCount)

                    Case eNumControlType.eComboBox
                        objcontrol = GetControl("comcombo" & iCombocount)

                    Case eNumControlType.eFlagsControl
                        objcontrol = GetControl("flags" & iFlagsCount)

                    Case eNumControlType.eColourPicker
                        objcontrol = GetControl("txtcolourval" & iColourCount)

                End Select

                If Not objcontrol Is Nothing Then
                    If Not objcontrol.m_lblLabel Is Nothing Then
                        'Set up label
                        objcontrol.m_lblLabel.Top = iTop
                        objcontrol.m_lblLabel.Left = iStartLeft
                        objcontrol.m_lblLabel.Width = iLabelWidth
                        objcontrol.m_lblLabel.Text = objfielddef.m_szLabel & ":"
                    End If

                    ' AddControl registers only non-Nothing controls, so the control can be used
                    ' without a check here; the label is optional.
                    objcontrol.m_objControl.Top = iTop
                    objcontrol.m_objControl.Left = iStartLeft + iLabelWidth + 6
                    iTop += objcontrol.m_objControl.Height + 2

                    ' MapValues relies on this link; fields that found no control keep Nothing and
                    ' are skipped when saving.
                    objfielddef.m_objControl = objcontrol

                    'Set up control details

                    objcontrol.m_objControl.Width = objfielddef.m_iScreenWidth
                    Select Case objfielddef.m_eControlType

                        Case eNumControlType.eFlagsControl
                            If TypeOf objcontrol.m_objControl Is CustomControl.FlagsControl Then
                                Dim objFlags As CustomControl.FlagsControl = CType(objcontrol.m_objControl, CustomControl.FlagsControl)

                                Dim iPos As Integer = 1

                                ' Flag descriptions are numbered from 1 in list order, so the cash
                                ' drawer's three texts become flags 1, 2 and 3; eText flag fields
                                ' get their descriptions but no value.
                                objFlags.ClearFlagDescriptions()

                                If Not objfielddef.m_arrComboItems Is Nothing Then
                                    For Each objitem As String In objfielddef.m_arrComboItems
                                        objFlags.FlagText(iPos) = objitem
                                        iPos += 1
                                    Next
                                End If

                                Select Case objfielddef.m_eFieldType
                                    Case eNumFieldType.eText

                                    Case eNumFieldType.eLong

                                        If Not m_objRec Is Nothing Then
                                            objFlags.Flag = m_objRec.LongField(CType(objkey.Key, Integer))
                                        Else
                                            objFlags.Flag = 0

                                        End If

                                End Select

                            End If


                        Case eNumControlType.eColourPicker
                            ' The value is read through ColorField, so the ARGB number that
                            ' MapValues writes through LongField round-trips to the same colour.
                            Dim objColourPicker As CustomControl.ColorPicker = CType(objcontrol.m_objControl, CustomControl.ColorPicker)

                            Select Case objfielddef.m_eFieldType
                                Case eNumFieldType.eLong
                                    objcontrol.SetInputBoxParams(objfielddef.m_iMaxChars, CustomControl.InputBox.MaskOptions.eLong, objfielddef.m_bPassword)

                                    If Not m_objRec Is Nothing Then
                                        objColourPicker.Color = m_objRec.ColorField(CType(objkey.Key, Integer))
                                    Else
                                        objColourPicker.Color = Color.Black

                                    End If

                            End Select

                        Case eNumControlType.eInputBox
                            Select Case objfielddef.m_eFieldType

                                Case eNumFieldType.eText
                                    objcontrol.SetInputBoxParams(objfielddef.m_iMaxChars, CustomControl.InputBox.MaskOptions.eText, objfielddef.m_bPassword)
                                    If Not m_objRec Is Nothing Then
                                        Dim szTemp As String = m_objRec.StringField(CType(objkey.Key, Integer))
                                        szTemp = m_objRec.StringField(CType(objkey.Key, Integer))

                                        ' Empty stored text falls back to the definition's
                                        ' default, so the currency symbol field shows "£" until a
                                        ' symbol is saved.
                                        If szTemp.Length = 0 Then
                                            szTemp = objfielddef.DefaultString
                                        End If

                                        objcontrol.m_objControl.Text = szTemp
                                    Else
                                        objcontrol.m_objControl.Text = objfielddef.DefaultString
                                    End If

                                Case eNumFieldType.eLong
                                    objcontrol.SetInputBoxParams(objfielddef.m_iMaxChars, CustomControl.InputBox.MaskOptions.eLong, objfielddef.m_bPassword)

                                    If Not m_objRec Is Nothing Then
                                        ' The Long is assigned to Text by implicit conversion, so
                                        ' 30 is shown as "30".
                                        objcontrol.m_objControl.Text = m_objRec.LongField(CType(objkey.Key, Integer))
                                    Else
                                        objcontrol.m_objControl.Text = "0"

                                    End If

                            End Select

                        Case eNumControlType.eComboBox
                            If TypeOf objcontrol.m_objControl Is CustomControl.ComboBoxEx Then
                                Dim objCbx As CustomControl.ComboBoxEx = CType(objcontrol.m_objControl, CustomControl.ComboBoxEx)

                                objCbx.Items.Clear()

                                ' With no width list, or an empty one, the combo gets a single
                                ' column 700 wide; otherwise columns are numbered from 1 with the
                                ' listed widths, so the currency combos get columns of 45 and 200.
                                If objfielddef.m_arrComboColWidths Is Nothing Then
                                    objCbx.AddCol(1, 700)
                                ElseIf objfielddef.m_arrComboColWidths.Count > 0 Then
                                    For i As Integer = 0 To objfielddef.m_arrComboColWidths.Count - 1
                                        objCbx.AddCol(i + 1, CType(objfielddef.m_arrComboColWidths(i), Integer))
                                    Next
                                Else
                                    objCbx.AddCol(1, 700)
                                End If

                                If Not objfielddef.m_arrComboItems Is Nothing Then
                                    For Each objitem As CustomControl.ComboBoxExItem In objfielddef.m_arrComboItems
                                        objCbx.Items.Add(objitem)
                                    Next
                                End If

                                Select Case objfielddef.m_eFieldType
                                    Case eNumFieldType.eText
                                        If Not m_objRec Is Nothing Then
                                            ' The stored value selects the item by its item data,
                                            ' as text for eText fields and as a number for eLong
                                            ' fields; without a cache object nothing is selected.
                                            objCbx.SelectedItemData = m_objRec.StringField(CType(objkey.Key, Integer))
                                        Else
                                            objCbx.SelectedItemData = Nothing
                                        End If

                                    Case eNumFieldType.eLong
                                        If Not m_objRec Is Nothing Then
                                            objCbx.SelectedItemData = m_objRec.LongField(CType(objkey.Key, Integer))
                                        Else
                                            objCbx.SelectedItemData = Nothing

                                        End If

                                End Select
                            End If
                    End Select


                    objcontrol.ShowControl()

                    ' Each kind has its own counter, so input boxes and combos are numbered
                    ' independently: the screen saver's fields 1, 2, 5, 6 and 7 use txtStringVal1
                    ' to 5, and field 3 uses comCombo1.
                    Select Case objfielddef.m_eControlType
                        Case eNumControlType.eInputBox
                            iInputCount += 1
                        Case eNumControlType.eComboBox
                            iCombocount += 1
                        Case eNumControlType.eFlagsControl
                            iFlagsCount += 1
                        Case eNumControlType.eColourPicker
                            iColourCount += 1

                    End Select
                End If
            Next

            ' The test button goes 10 pixels below the last placed row and takes TextButtonText as
            ' its caption.
            If WantTestButton Then
                Dim objcontrol As cControlRec

                objcontrol = Me.GetControl("btntest")
                If Not objcontrol Is Nothing Then
                    objcontrol.TextValue = Me.TextButtonText
                    objcontrol.m_objControl.Top = iTop + 10
                    objcontrol.ShowControl()

                End If
            End If

            Return True


        End Function

        ''' <summary>
        ''' Copies each placed control's value into the cache by field type: eText fields through
        ''' TextValue into StringField, eLong fields through LongValue into LongField. Fields that
        ''' got no control in LoadRecord keep their cached values.
        ''' </summary>
        Public Sub MapValues()
            Dim objfielddef As cFieldDef


            For Each objkey As DictionaryEntry In m_arrFieldDefs
                objfielddef = CType(objkey.Value, cFieldDef)
                If Not objfielddef.m_objControl Is Nothing Then
                    Select Case objfielddef.m_eFieldType

                        Case eNumFieldType.eText
                            If m_objRec Is Nothing Then Continue For
                            m_objRec.StringField(CType(objkey.Key, Integer)) = objfielddef.m_objControl.TextValue

                        Case eNumFieldType.eLong
                            If Not m_objRec Is Nothing Then
                                m_objRec.LongField(CType(objkey.Key, Integer)) = objfielddef.m_objControl.LongValue
                            End If


                    End Select
                End If
            Next
        End Sub

        ''' <summary>
        ''' Copies form values into the cache only when a form is given, then rewrites the group's
        ''' rows through cGlobalSetting.Update; without a cache object nothing is written and False
        ''' is returned.
        ''' </summary>
        Public Overridable Function SaveRecord(ByVal objForm As System.Windows.Forms.Form) As Boolean
            Dim bOK As Boolean = False

            If Not objForm Is Nothing Then
                MapValues()
            End If

            If Not m_objRec Is Nothing Then
                bOK = m_objRec.Update()
            End If

            Return bOK

        End Function

    End Class

#End Region

    ''' <summary>
    ''' Rear display group: four message texts at field numbers 1 to 4 and two numbers at 5 and 6,
    ''' all edited in input boxes.
    ''' </summary>
    Public Class cRearDisplaySettings
        Inherits cBaseGlobalSettingsRec


#Region "Setup"


        Public Overrides Sub InitSetupScreen(ByVal objForm As System.Windows.Forms.Form)
            MyBase.InitSetupScreen(objForm)

        End Sub

#End Region


        ''' <summary>
        ''' The numbers 1 to 6 given here are also the FieldNo values that the properties below read
        ''' and write.
        ''' </summary>
        Public Sub New(ByVal objrec As cGlobalSetting)
            MyBase.New(objrec)

            Me.AddFieldDef(1, eNumFieldType.eText, "Rear Message1", 500, 254, False, eNumControlType.eInputBox, Nothing, String.Empty, Nothing)
            Me.AddFieldDef(2, eNumFieldType.eText, "Rear Message2", 500, 254, False, eNumControlType.eInputBox, Nothing, String.Empty, Nothing)
            Me.AddFieldDef(3, eNumFieldType.eText, "Terminal Locked Message1", 500, 254, False, eNumControlType.eInputBox, Nothing, String.Empty, Nothing)
            Me.AddFieldDef(4, eNumFieldType.eText, "Terminal Locked Message2", 500, 254, False, eNumControlType.eInputBox, Nothing, String.Empty, Nothing)
            Me.AddFieldDef(5, eNumFieldType.eLong, "RearScreenPictureDelay", 80, 4, False, eNumControlType.eInputBox, Nothing, String.Empty, Nothing)
            Me.AddFieldDef(6, eNumFieldType.eLong, "RearLCDItems", 80, 4, False, eNumControlType.eInputBox, Nothing, String.Empty, Nothing)

            Me.WantTestButton = False
        End Sub

        ''' <summary>
        ''' Reads through StringField, so an unset message and a missing cache object both give
        ''' empty text.
        ''' </summary>
        Public Property RearMessage1() As String
            Get
                If Not m_objRec Is Nothing Then
                    Return m_objRec.StringField(1)
                End If
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If Not m_objRec Is Nothing Then
                    m_objRec.StringField(1) = value
                End If
            End Set
        End Property

        Public Property RearMessage2() As String
            Get
                If Not m_objRec Is Nothing Then
                    Return m_objRec.StringField(2)
                End If
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If Not m_objRec Is Nothing Then
                    m_objRec.StringField(2) = value
                End If
            End Set
        End Property

        Public Property TerminalLockedMessage1() As String
            Get
                If Not m_objRec Is Nothing Then
                    Return m_objRec.StringField(3)
                End If
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If Not m_objRec Is Nothing Then
                    m_objRec.StringField(3) = value
                End If
            End Set
        End Property

        Public Property TerminalLockedMessage2() As String
            Get
                If Not m_objRec Is Nothing Then
                    Return m_objRec.StringField(4)
                End If
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If Not m_objRec Is Nothing Then
                    m_objRec.StringField(4) = value

                End If
            End Set
        End Property

        ''' <summary>
        ''' Values below 10 read as 10, so stored "5" or "" reads 10 while "25" reads 25; the setter
        ''' stores the value unchanged.
        ''' </summary>
        Public Property RearScreenPictureDelay() As Integer
            Get
                If Not m_objRec Is Nothing Then
                    If m_objRec.IntField(5) < 10 Then Return 10
                    Return m_objRec.IntField(5)
                End If
                Return 10
            End Get
            Set(ByVal value As Integer)
                If Not m_objRec Is Nothing Then
                    m_objRec.IntField(5) = value

                End If
            End Set
        End Property

        ''' <summary>
        ''' Same pattern with a floor of 2: stored "0" or "" reads 2, and "4" reads 4.
        ''' </summary>
        Public Property RearLCDItems() As Integer
            Get
                If Not m_objRec Is Nothing Then
                    If m_objRec.IntField(6) < 2 Then Return 2
                    Return m_objRec.IntField(6)
                End If
                Return 2
            End Get
            Set(ByVal value As Integer)
                If Not m_objRec Is Nothing Then
                    m_objRec.IntField(6) = value

                End If
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Currency group: field 1 is the main currency code chosen from a two-column combo, field 2 is
    ''' its symbol typed in, and field 3 is a media number chosen from a combo filled by
    ''' cMedia.InitCombo with "&lt;&lt;NONE&gt;&gt;" passed in.
    ''' </summary>
    Public Class cCurrencySettings
        Inherits cBaseGlobalSettingsRec

#Region "Setup"


        Public Overrides Sub InitSetupScreen(ByVal objForm As System.Windows.Forms.Form)
            MyBase.InitSetupScreen(objForm)

        End Sub

#End Region


        ''' <summary>
        ''' The combo item lists are built for each wrapper instance before the field definitions
        ''' that reference them are added.
        ''' </summary>
        Public Sub New(ByVal objrec As cGlobalSetting)
            MyBase.New(objrec)
            Dim objCurrency As New cCurrency
            Dim arrComboitems As New ArrayList
            Dim arrOtherMedias As New ArrayList
            Dim arrComboWidths As New ArrayList
            arrComboWidths.Add(45)
            arrComboWidths.Add(200)

            objCurrency.InitCombo(arrComboitems)

            Dim objMedia As New cMedia
            objMedia.InitCombo(arrOtherMedias, "<<NONE>>")


            ' As an eText combo, the field is selected on load by the stored code as item data and
            ' saved from the first column of the selected item.
            Me.AddFieldDef(1, eNumFieldType.eText, "Main Currency", 190, 4, False, eNumControlType.eComboBox, arrComboitems, "GBP", arrComboWidths)
            Me.AddFieldDef(2, eNumFieldType.eText, "Main Currency Symbol", 190, 4, False, eNumControlType.eInputBox, Nothing, "£", Nothing)

            Me.AddFieldDef(3, eNumFieldType.eLong, "Alt SubTotal Media", 190, 4, False, eNumControlType.eComboBox, arrOtherMedias, "", arrComboWidths)

            Me.WantTestButton = False
        End Sub

        ''' <summary>
        ''' Empty stored text reads as "GBP", the same default the setup form shows for this field.
        ''' </summary>
        Public Property BaseCurrency() As String
            Get
                If Not m_objRec Is Nothing Then
                    If m_objRec.StringField(1).Length = 0 Then Return "GBP"
                    Return m_objRec.StringField(1)
                End If
                Return "GBP"
            End Get
            Set(ByVal value As String)
                If Not m_objRec Is Nothing Then
                    m_objRec.StringField(1) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Unlike BaseCurrency, this property has no default; "£" applies only on the setup form.
        ''' </summary>
        Public Property CurrencySymbol() As String
            Get
                If Not m_objRec Is Nothing Then
                    Return m_objRec.StringField(2)
                End If
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If Not m_objRec Is Nothing Then
                    m_objRec.StringField(2) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Underscores become spaces, so a stored "R_" is shown as "R ".
        ''' </summary>
        Public ReadOnly Property CurrencySymbolFormatted() As String
            Get
                Return Me.CurrencySymbol.Replace("_", " ")
            End Get

        End Property

        ''' <summary>
        ''' With no cache object, Nothing is returned, which reads as 0 for a Long.
        ''' </summary>
        Public Property AltMediaNo() As Long
            Get
                If Not m_objRec Is Nothing Then
                    Return m_objRec.LongField(3)
                End If
                Return Nothing
            End Get
            Set(ByVal value As Long)
                If Not m_objRec Is Nothing Then
                    m_objRec.LongField(3) = value
                End If
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Screen saver group: fields 1, 2, 5 and 6 are numbers in input boxes, field 3 is the mode
    ''' chosen from a combo, field 4 is a colour kept as an ARGB number, and field 7 is free text.
    ''' </summary>
    Public Class cScreenSaverSettings
        Inherits cBaseGlobalSettingsRec

#Region "Setup"

        Public Overrides Sub InitSetupScreen(ByVal objForm As System.Windows.Forms.Form)
            MyBase.InitSetupScreen(objForm)

        End Sub

#End Region


        ''' <summary>
        ''' Each mode item carries its enum value as item data; LoadRecord selects it from
        ''' LongField(3), and MapValues saves LongItemData back to the same field.
        ''' </summary>
        Public Sub New(ByVal objrec As cGlobalSetting)
            MyBase.New(objrec)
            Dim arrComboItems As New ArrayList
            Dim objCbxItem As CustomControl.ComboBoxExItem
            objCbxItem = New CustomControl.ComboBoxExItem()
            objCbxItem.Item(1) = "None"
            objCbxItem.ItemData = CustomControl.ScreenSaver.enumMode.eNone
            arrComboItems.Add(objCbxItem)

            objCbxItem = New CustomControl.ComboBoxExItem()
            objCbxItem.Item(1) = "Pictures"
            objCbxItem.ItemData = CustomControl.ScreenSaver.enumMode.ePictures
            arrComboItems.Add(objCbxItem)

            objCbxItem = New CustomControl.ComboBoxExItem()
            objCbxItem.Item(1) = "PowerSave"
            objCbxItem.ItemData = CustomControl.ScreenSaver.enumMode.ePowerSave
            arrComboItems.Add(objCbxItem)

            objCbxItem = New CustomControl.ComboBoxExItem()
            objCbxItem.Item(1) = "ScrollText"
            objCbxItem.ItemData = CustomControl.ScreenSaver.enumMode.eScrollText
            arrComboItems.Add(objCbxItem)


            Me.AddFieldDef(1, eNumFieldType.eLong, "Picture Delay", 80, 4, False, eNumControlType.eInputBox, Nothing, String.Empty, Nothing)
            Me.AddFieldDef(2, eNumFieldType.eLong, "Timeout (Sec)", 80, 4, False, eNumControlType.eInputBox, Nothing, String.Empty, Nothing)
            Me.AddFieldDef(3, eNumFieldType.eLong, "Mode", 130, 4, False, eNumControlType.eComboBox, arrComboItems, String.Empty, Nothing)
            Me.AddFieldDef(4, eNumFieldType.eLong, "Colour", 80, 4, False, eNumControlType.eColourPicker, Nothing, String.Empty, Nothing)
            Me.AddFieldDef(5, eNumFieldType.eLong, "PowerSave From Hour", 80, 4, False, eNumControlType.eInputBox, Nothing, String.Empty, Nothing)
            Me.AddFieldDef(6, eNumFieldType.eLong, "PowerSave To Hour", 80, 4, False, eNumControlType.eInputBox, Nothing, String.Empty, Nothing)
            Me.AddFieldDef(7, eNumFieldType.eText, "Text", 500, 254, False, eNumControlType.eInputBox, Nothing, String.Empty, Nothing)

            Me.WantTestButton = False
        End Sub

        ''' <summary>
        ''' Values below 10 read as 10, so an unset delay reads 10.
        ''' </summary>
        Public Property ScreenSaverPictureDelay() As Integer
            Get
                If Not m_objRec Is Nothing Then
                    If m_objRec.IntField(1) < 10 Then Return 10

                    Return m_objRec.IntField(1)
                End If
                Return 10
            End Get
            Set(ByVal value As Integer)
                If Not m_objRec Is Nothing Then
                    m_objRec.IntField(1) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' The timeout is given the same floor of 10 seconds.
        ''' </summary>
        Public Property ScreenSaverTimeout() As Integer
            Get
                If Not m_objRec Is Nothing Then
                    If m_objRec.IntField(2) < 10 Then Return 10

                    Return m_objRec.IntField(2)
                End If
                Return 10
            End Get
            Set(ByVal value As Integer)
                If Not m_objRec Is Nothing Then
                    m_objRec.IntField(2) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' The stored integer is cast to the enum without a range check; an absent or unconvertible
        ''' value reads as the enum member numbered 0.
        ''' </summary>
        Public Property ScreenSaverMode() As CustomControl.ScreenSaver.enumMode
            Get
                If Not m_objRec Is Nothing Then
                    Return CType(m_objRec.IntField(3), CustomControl.ScreenSaver.enumMode)
                End If

                Return CustomControl.ScreenSaver.enumMode.eNone
            End Get
            Set(ByVal value As CustomControl.ScreenSaver.enumMode)
                If Not m_objRec Is Nothing Then
                    m_objRec.IntField(3) = CType(value, Integer)
                End If
            End Set
        End Property

        ''' <summary>
        ''' An absent field reads as Color.Black; empty stored text reads as a colour with zero
        ''' alpha, as ColorField describes.
        ''' </summary>
        Public Property ScreenSaverColour() As Color
            Get
                If Not m_objRec Is Nothing Then
                    Return m_objRec.ColorField(4)
                End If
                Return Color.Black
            End Get
            Set(ByVal value As Color)
                If Not m_objRec Is Nothing Then
                    m_objRec.ColorField(4) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' An absent hour reads as 0; unlike the delays, no floor is applied.
        ''' </summary>
        Public Property PowerSaveFromHour() As Integer
            Get
                If Not m_objRec Is Nothing Then
                    Return m_objRec.IntField(5)
                End If
                Return Nothing
            End Get
            Set(ByVal value As Integer)
                If Not m_objRec Is Nothing Then
                    m_objRec.IntField(5) = value
                End If
            End Set
        End Property

        Public Property PowerSaveToHour() As Integer
            Get
                If Not m_objRec Is Nothing Then
                    Return m_objRec.IntField(6)
                End If
                Return Nothing
            End Get
            Set(ByVal value As Integer)
                If Not m_objRec Is Nothing Then
                    m_objRec.IntField(6) = value
                End If
            End Set
        End Property

        Public Property ScreenSaverText() As String
            Get
                If Not m_objRec Is Nothing Then
                    Return m_objRec.StringField(7)
                End If
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If Not m_objRec Is Nothing Then
                    m_objRec.StringField(7) = value
                End If
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Cash drawer group: fields 1 and 2 hold numbers of seconds, and field 3 holds a flag value
    ''' edited with a FlagsControl whose three descriptions are numbered 1 to 3. Only this group
    ''' sets WantTestButton.
    ''' </summary>
    Public Class cCashDrawerSettings
        Inherits cBaseGlobalSettingsRec

#Region "Setup"

        Public Overrides Sub InitSetupScreen(ByVal objForm As System.Windows.Forms.Form)
            MyBase.InitSetupScreen(objForm)

        End Sub

#End Region


        ''' <summary>
        ''' The items here are plain strings used as flag descriptions, not combo items.
        ''' </summary>
        Public Sub New(ByVal objrec As cGlobalSetting)
            MyBase.New(objrec)

            Dim arrComboItems As New ArrayList
            arrComboItems.Add("Drawer Must Be Closed")
            arrComboItems.Add("Drawer Opens In Training Mode")
            arrComboItems.Add("Dont Open Drawer On Zero Balance")

            Me.AddFieldDef(1, eNumFieldType.eLong, "Sound Alarm After Seconds", 80, 4, False, eNumControlType.eInputBox, Nothing, String.Empty, Nothing)
            Me.AddFieldDef(2, eNumFieldType.eLong, "Alarm Timeout After Seconds", 80, 4, False, eNumControlType.eInputBox, Nothing, String.Empty, Nothing)
            Me.AddFieldDef(3, eNumFieldType.eLong, "Flag", 500, 10, False, eNumControlType.eFlagsControl, arrComboItems, String.Empty, Nothing)

            Me.WantTestButton = True
        End Sub

        ''' <summary>
        ''' The numbers 1 to 3 match the flag description numbers that LoadRecord assigns from the
        ''' constructor's list.
        ''' </summary>
        Public Enum eCashDrawerFlags
            eNONE = 0
            eDrawerMustBeClosed = 1
            eDrawerOpensInTrainingMode = 2
            eDontOpenCashDrawerOnZeroBalance = 3
        End Enum

        ''' <summary>
        ''' An absent value reads as 0, with no floor.
        ''' </summary>
        Public Property DrawerAlarmStartTime() As Integer
            Get
                If Not m_objRec Is Nothing Then
                    Return m_objRec.IntField(1)
                End If
                Return Nothing
            End Get
            Set(ByVal value As Integer)
                If Not m_objRec Is Nothing Then
                    m_objRec.IntField(1) = value
                End If
            End Set
        End Property

        Public Property DrawerAlarmTimeout() As Integer
            Get
                If Not m_objRec Is Nothing Then
                    Return m_objRec.IntField(2)
                End If
                Return Nothing
            End Get
            Set(ByVal value As Integer)
                If Not m_objRec Is Nothing Then
                    m_objRec.IntField(2) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' The raw flag value kept in field 3, which CashDrawerFlags tests.
        ''' </summary>
        Public Property Flags1() As Long
            Get
                If Not m_objRec Is Nothing Then
                    Return m_objRec.LongField(3)
                End If
                Return Nothing
            End Get
            Set(ByVal value As Long)
                If Not m_objRec Is Nothing Then
                    m_objRec.LongField(3) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Default property that tests one flag by passing the stored field 3 value and the enum's
        ''' number to cRecordset.BitSelected.
        ''' </summary>
        Default Public ReadOnly Property CashDrawerFlags(ByVal eFlag As eCashDrawerFlags) As Boolean
            Get
                Return cRecordset.BitSelected(Flags1, CType(eFlag, Integer))
            End Get
        End Property


    End Class



End Class
