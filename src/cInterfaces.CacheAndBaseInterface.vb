' Keeps the settings from the Interfaces table in memory, with one cInterface per RecordType, each
' holding a hashtable from field number to raw string value. Cache reads every row of the
' recordset and hands each one to UpdateCache, which files it under its type. FindCache returns
' the single shared cInterface for a type, loading the table on first use and creating an empty
' entry when the type has no rows. GetInterFace wraps that shared instance in a subclass of
' cBaseInterfaceRec chosen by type, and cInterface.Update writes a type back by deleting its rows
' and reinserting each non-empty value. New entries are added to m_Cache under m_objCacheLock.
Partial Public Class cInterfaces
    Inherits cRecordset

    ' 'Collection' of cInterfaceCache 'records' using a hashtable
    ' Key is a 'eInterfaceType' property
    ' Value is an instance of 'cInterface'

    Public Class cInterface
        ' Cache

        Public m_eType As eInterfaceType
        ''' <summary>
        ''' Maps an Integer field number to its cInterfacesRec, filled by AddRec and by the typed
        ''' property setters.
        ''' </summary>
        Public m_arrData As New Hashtable

        ''' <summary>
        ''' Stores the given object itself, so later changes made to objRec through other references
        ''' show up in the cache. A second record for the same field number replaces the first
        ''' instead of raising the duplicate-key error that Hashtable.Add would give.
        ''' </summary>
        Public Sub AddRec(ByVal objRec As cInterfacesRec)

            ' Add 'objRec' into the cache (not a copy, NB)
            ' Always replace existing
            If m_arrData.ContainsKey(objRec.m_iFieldNo) Then
                m_arrData.Remove(objRec.m_iFieldNo)
            End If

            m_arrData.Add(objRec.m_iFieldNo, objRec)
        End Sub

        ''' <summary>
        ''' Empties the field map only; database rows are untouched until Update runs, and an Update
        ''' after DeleteCache deletes every row for this type and writes none back.
        ''' </summary>
        Public Sub DeleteCache()
            m_arrData.Clear()
        End Sub

        ''' <summary>
        ''' Saves this type by deleting all of its rows and then writing one row per cached field
        ''' whose value is non-empty, so a field whose value is Nothing or empty disappears from the
        ''' table. The result reflects only the last row written: with fields 1 and 2 set, a failure
        ''' on 1 and a success on 2 returns True. When no field has a value, False is returned even
        ''' though the delete succeeded.
        ''' </summary>
        Public Function Update() As Boolean
            Dim objData As New cInterfaces
            objData.IgnoreUpdateCache = True
            Dim bSuccess As Boolean = False

            ' The delete runs before anything is written; if it fails, no row is touched and the
            ' method returns False.
            If objData.Execute("Delete From Interfaces Where RecordType = " & CType(Me.m_eType, String), True) Then

                If m_arrData IsNot Nothing Then

                    ' Iterates a clone so that changes to m_arrData made elsewhere during the loop
                    ' cannot invalidate the enumerator; Hashtable.Clone is shallow, so the records
                    ' themselves are still shared.
                    For Each Entry As DictionaryEntry In CType(m_arrData.Clone, Hashtable)
                        Dim objRecIN As cInterfacesRec = CType(Entry.Value, cInterfacesRec)

                        If objRecIN IsNot Nothing Then
                            If objRecIN.m_szData IsNot Nothing AndAlso objRecIN.m_szData.Length > 0 Then ' Update if it's got a value
                                ' First, make sure no Record exists
                                ' (to get around no 'isolation level' action queries / multi user)
                                If objData.Open("Select * From Interfaces Where RecordType = " & CType(Me.m_eType, String) & " AND FieldNo=" & CType(objRecIN.m_iFieldNo, String), False) Then
                                    ' After the delete the select normally finds nothing, and a
                                    ' new row is added with both key columns set. If a row for
                                    ' this type and field number has appeared in the meantime, it
                                    ' is edited instead, so the pair is not inserted twice.
                                    If objData.EOF Then
                                        objData.AddNew()
                                        objData.Fields("RecordType") = Me.m_eType
                                        objData.Fields("FieldNo") = objRecIN.m_iFieldNo
                                    Else
                                        objData.Edit()
                                    End If
                                    objData.Fields("ItemValue") = objRecIN.m_szData
                                    bSuccess = objData.Update()
                                End If
                                ' Called for each non-empty field whether or not Open succeeded.
                                objData.Close()
                            End If
                        End If
                    Next 'End, for each field

                End If 'End, if we've got an array

            End If ' End, if the delete was a success for that intrface

            Return bSuccess
        End Function

        ''' <summary>
        ''' Default property, so cache(5) returns the record object for field 5 itself, or Nothing
        ''' when that field has never been loaded or set; callers must check for Nothing before
        ''' reading m_szData.
        ''' </summary>
        Default Public ReadOnly Property GetField(ByVal iNo As Integer) As cInterfacesRec
            Get
                If m_arrData.ContainsKey(iNo) Then
                    Dim objReturn As cInterfacesRec = CType(m_arrData(iNo), cInterfacesRec)
                    If objReturn IsNot Nothing Then
                        Return objReturn
                    End If
                End If

                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Reads return String.Empty for an unknown field number, but a known record whose m_szData
        ''' is Nothing returns Nothing, so callers comparing with an empty string should allow both.
        ''' A write to a new field number creates and registers the record, which is what lets the
        ''' value reach the database on the next Update.
        ''' </summary>
        Public Property StringField(ByVal iNo As Integer) As String
            Get
                If m_arrData.ContainsKey(iNo) Then
                    Dim objReturn As cInterfacesRec = CType(m_arrData(iNo), cInterfacesRec)

                    If objReturn IsNot Nothing Then
                        Return objReturn.m_szData
                    End If
                End If

                Return String.Empty
            End Get

            Set(ByVal Value As String)
                Dim objRec As cInterfacesRec

                If m_arrData.ContainsKey(iNo) Then
                    objRec = CType(m_arrData(iNo), cInterfacesRec)
                    If objRec Is Nothing Then
                        objRec = New cInterfacesRec
                        objRec.m_iFieldNo = iNo
                    End If
                Else
                    ' Not there, we need to add in...
                    objRec = New cInterfacesRec
                    objRec.m_iFieldNo = iNo
                    m_arrData.Add(iNo, objRec)
                End If

                ' Now set the value for this record, to the string conversion of passed value
                objRec.m_szData = CType(Value, String)
            End Set
        End Property

        ''' <summary>
        ''' Values are kept as text and parsed again on every read. A missing or empty value reads
        ''' as 0, and text the conversion rejects, such as "abc", also reads as 0 because the
        ''' exception is swallowed, so 0 cannot be told apart from bad data. Both directions use
        ''' VB's CType conversion, so the text follows the current culture's number format.
        ''' </summary>
        Public Property DoubleField(ByVal iNo As Integer) As Double
            Get
                If m_arrData.ContainsKey(iNo) Then
                    Dim objReturn As cInterfacesRec = CType(m_arrData(iNo), cInterfacesRec)

                    If objReturn IsNot Nothing Then
                        Dim dValue As Double = 0.0

                        Try
                            If objReturn.m_szData IsNot Nothing AndAlso objReturn.m_szData.Length > 0 Then
                                dValue = CType(objReturn.m_szData, Double)
                            End If

                        Catch ex As Exception
                            dValue = 0.0
                        End Try

                        Return dValue
                    End If
                End If

                Return 0.0
            End Get

            Set(ByVal Value As Double)
                Dim objRec As cInterfacesRec

                ' Stores the text form of the value: under a culture using a point as decimal
                ' separator, 2.5 is kept as "2.5" and reads back as 2.5 under that same culture.
                If m_arrData.ContainsKey(iNo) Then
                    objRec = CType(m_arrData(iNo), cInterfacesRec)
                    If objRec Is Nothing Then
                        objRec = New cInterfacesRec
                        objRec.m_iFieldNo = iNo
                    End If
                Else
                    ' Not there, we need to add in...
                    objRec = New cInterfacesRec
                    objRec.m_iFieldNo = iNo
                    m_arrData.Add(iNo, objRec)
                End If

                ' Now set the value for this record, to the string conversion of passed value
                objRec.m_szData = CType(Value, String)
            End Set
        End Property

        ''' <summary>
        ''' Same storage scheme as DoubleField, with the text parsed as a Long; missing, empty or
        ''' unparseable text reads as 0.
        ''' </summary>
        Public Property LongField(ByVal iNo As Integer) As Long
            Get
                If m_arrData.ContainsKey(iNo) Then
                    Dim objReturn As cInterfacesRec = CType(m_arrData(iNo), cInterfacesRec)

                    If objReturn IsNot Nothing Then
                        Dim lValue As Long = 0

                        Try
                            If objReturn.m_szData IsNot Nothing AndAlso objReturn.m_szData.Length > 0 Then
                                lValue = CType(objReturn.m_szData, Long)
                            End If

                        Catch ex As Exception
                            lValue = 0
                        End Try

                        Return lValue
                    End If
                End If

                Return 0
            End Get

            Set(ByVal value As Long)
                Dim objRec As cInterfacesRec

                If m_arrData.ContainsKey(iNo) Then
                    objRec = CType(m_arrData(iNo), cInterfacesRec)
                    If objRec Is Nothing Then
                        objRec = New cInterfacesRec
                        objRec.m_iFieldNo = iNo
                    End If
                Else
                    ' Not there, we need to add in...
                    objRec = New cInterfacesRec
                    objRec.m_iFieldNo = iNo
                    m_arrData.Add(iNo, objRec)
                End If

                ' Now set the value for this record, to the string conversion of passed value
                objRec.m_szData = CType(value, String)

            End Set
        End Property

        ''' <summary>
        ''' Here the empty check sits outside the Try, but the outcome matches the other getters:
        ''' missing, empty or rejected text reads as 0. Text outside Integer range, such as
        ''' "3000000000", raises an overflow during conversion and also reads as 0.
        ''' </summary>
        Public Property IntField(ByVal iNo As Integer) As Integer
            Get
                If m_arrData.ContainsKey(iNo) Then
                    Dim objReturn As cInterfacesRec = CType(m_arrData(iNo), cInterfacesRec)

                    If objReturn IsNot Nothing Then
                        Dim iValue As Integer = 0
                        If objReturn.m_szData IsNot Nothing AndAlso objReturn.m_szData.Length > 0 Then
                            Try
                                iValue = CType(objReturn.m_szData, Integer)
                            Catch ex As Exception
                                iValue = 0
                            End Try
                        End If

                        Return iValue
                    End If
                End If

                Return 0
            End Get

            Set(ByVal Value As Integer)
                Dim objRec As cInterfacesRec

                If m_arrData.ContainsKey(iNo) Then
                    objRec = CType(m_arrData(iNo), cInterfacesRec)
                    If objRec Is Nothing Then
                        objRec = New cInterfacesRec
                        objRec.m_iFieldNo = iNo
                    End If
                Else
                    ' Not there, we need to add in...
                    objRec = New cInterfacesRec
                    objRec.m_iFieldNo = iNo
                    m_arrData.Add(iNo, objRec)

                End If

                ' Now set the value for this record, to the string conversion of passed value
                objRec.m_szData = CType(Value, String)

            End Set
        End Property

    End Class

    ''' <summary>
    ''' One cached setting. m_iFieldNo is both the key under which it is stored in
    ''' cInterface.m_arrData and the FieldNo column it is written to; m_szData is the raw ItemValue
    ''' text that the typed properties parse.
    ''' </summary>
    Public Class cInterfacesRec
        ' Record

        Public m_iFieldNo As Integer
        Public m_szData As String

    End Class

    Partial Public Class cBaseInterfaceRec

        ''' <summary>
        ''' The shared cInterface for this type, passed to the constructor; values written through
        ''' it are the ones that cInterface.Update saves.
        ''' </summary>
        Protected m_objRec As cInterface
        ''' <summary>
        ''' Registered setup controls keyed by lower-cased control name, filled by AddControl and
        ''' read by GetControl.
        ''' </summary>
        Public m_arrControl As New Hashtable
        ''' <summary>
        ''' Field definitions keyed by position, so enumeration runs in ascending iPos order
        ''' whatever order AddFieldDef was called in.
        ''' </summary>
        Public m_arrFieldDefs As New SortedList
        Private m_bWantTestButton As Boolean
        ''' <summary>
        ''' Caption used until TestButtonText is set.
        ''' </summary>
        Private m_szTextButtonText As String = "Test"

        ''' <summary>
        ''' Backing lists for the three combo properties below; each is filled on its first read and
        ''' then returned as the same instance for the life of this object.
        ''' </summary>
        Private m_arrAdjustmentGroup As New System.Collections.ArrayList
        Private m_arrMedias As New System.Collections.ArrayList
        Private m_arrAdjustments As New System.Collections.ArrayList

        ''' <summary>
        ''' Built once. The first read adds a "NONE" item with ItemData 0, followed by one item per
        ''' adjustment group in the sorted cache's order, each with the group number as ItemData.
        ''' Later reads return the same list even if the groups have since changed, and a caller
        ''' that alters the list alters it for every later reader. If the sorted cache is Nothing,
        ''' the list holds only "NONE" and is never rebuilt, because Count is then 1.
        ''' </summary>
        Public ReadOnly Property AdjustmentGroupArray() As ArrayList
            Get

                If Me.m_arrAdjustmentGroup.Count = 0 Then
                    Dim objItem As New CustomControl.ComboBoxExItem
                    objItem.Item(1) = "NONE"
                    objItem.ItemData = 0

                    Me.m_arrAdjustmentGroup.Add(objItem)

                    Dim objcache As New cAdjustMentGroups
                    Dim srtArray As SortedList = objcache.SortedCache
                    Dim objRec As cAdjustMentGroupsRec

                    If srtArray IsNot Nothing Then

                        For Each entry As DictionaryEntry In srtArray
                            objRec = CType(entry.Value, cAdjustMentGroupsRec)

                            objItem = New CustomControl.ComboBoxExItem
                            objItem.Item(1) = objRec.Description
                            objItem.ItemData = objRec.AdjustmentGroupNo
                            Me.m_arrAdjustmentGroup.Add(objItem)

                        Next
                    End If ' End, if no recrds

                End If ' End of if we already have the cache

                Return Me.m_arrAdjustmentGroup
            End Get
        End Property

        ''' <summary>
        ''' Same lazy scheme as AdjustmentGroupArray: a leading "NONE" item with 0, then each media
        ''' description with m_lMediaNo as ItemData.
        ''' </summary>
        Public ReadOnly Property MediaArray() As ArrayList
            Get

                If Me.m_arrMedias.Count = 0 Then
                    Dim objItem As New CustomControl.ComboBoxExItem
                    objItem.Item(1) = "NONE"
                    objItem.ItemData = 0

                    Me.m_arrMedias.Add(objItem)

                    Dim objcache As New cMedia
                    Dim srtArray As SortedList = objcache.SortedCache
                    Dim objRec As cMediaRec

                    If srtArray IsNot Nothing Then

                        For Each entry As DictionaryEntry In srtArray
                            objRec = CType(entry.Value, cMediaRec)

                            objItem = New CustomControl.ComboBoxExItem
                            objItem.Item(1) = objRec.Description
                            objItem.ItemData = objRec.m_lMediaNo
                            Me.m_arrMedias.Add(objItem)

                        Next
                    End If ' End, if no recrds

                End If ' End of if we already have the cache

                Return Me.m_arrMedias

            End Get
        End Property

        ''' <summary>
        ''' Same lazy scheme, with m_lAdjustMentNo as each item's ItemData after the leading "NONE"
        ''' item with 0.
        ''' </summary>
        Public ReadOnly Property AdjustmentArray() As ArrayList
            Get

                If Me.m_arrAdjustments.Count = 0 Then
                    Dim objItem As New CustomControl.ComboBoxExItem
                    objItem.Item(1) = "NONE"
                    objItem.ItemData = 0

                    Me.m_arrAdjustments.Add(objItem)

                    Dim objcache As New cAdjustments
                    Dim srtArray As SortedList = objcache.SortedCache
                    Dim objRec As cAdjustmentsItem

                    If srtArray IsNot Nothing Then

                        For Each entry As DictionaryEntry In srtArray
                            objRec = CType(entry.Value, cAdjustmentsItem)

                            objItem = New CustomControl.ComboBoxExItem
                            objItem.Item(1) = objRec(False)  ' Not using printed name
                            objItem.ItemData = objRec.m_lAdjustMentNo
                            Me.m_arrAdjustments.Add(objItem)

                        Next
                    End If ' End, if no recrds

                End If ' End of if we already have the cache

                Return Me.m_arrAdjustments

            End Get
        End Property

        ''' <summary>
        ''' Empty hook for subclasses that receives the sender, the event args and the field
        ''' position; the base does nothing.
        ''' </summary>
        Public Overridable Sub SelectionChangeCommitted(sender As System.Object, e As System.EventArgs, iPos As Integer)

        End Sub

        ''' <summary>
        ''' Empty overridable hook like SelectionChangeCommitted, again taking the field position as
        ''' iPos.
        ''' </summary>
        Public Overridable Sub OnEnquiry(sender As System.Object, e As System.EventArgs, iPos As Integer)

        End Sub

        ''' <summary>
        ''' Names are lower-cased before storing, so GetControl lookups ignore case. A control that
        ''' is Nothing or has no name is silently dropped, and registering two controls whose names
        ''' differ only in case makes Hashtable.Add raise an exception. The label is stored without
        ''' a check and may be Nothing.
        ''' </summary>
        Public Sub AddControl(ByVal lblLabel As System.Windows.Forms.Label, ByVal objControl As System.Windows.Forms.Control)
            ' We pass in the label, control(s) for the interface.
            ' These have to be named, otherwise no point using them,
            ' and we use the name of the control itself.
            Dim objRec As New cControlRec
            objRec.m_lblLabel = lblLabel
            objRec.m_objControl = objControl

            Dim szControlName As String = String.Empty
            If objControl IsNot Nothing Then
                szControlName = objControl.Name
            End If

            If szControlName.Length > 0 Then
                Me.m_arrControl.Add(szControlName.ToLower, objRec)
            End If
        End Sub

        ''' <summary>
        ''' Lower-cases the given name in the same way as AddControl, so "TxtPort" finds a control
        ''' registered as "txtport"; returns Nothing when no control was registered under that name.
        ''' txtName must not be Nothing, since ToLower is called on it.
        ''' </summary>
        Public Function GetControl(ByVal txtName As String) As cControlRec
            Dim objReturn As cControlRec = Nothing

            If Me.m_arrControl.ContainsKey(txtName.ToLower) Then
                objReturn = CType(Me.m_arrControl.Item(txtName.ToLower), cControlRec)
            End If

            Return objReturn
        End Function

        ''' <summary>
        ''' Empty hook; because the controls are passed ByRef, an override can replace the control
        ''' instances themselves as well as set their contents.
        ''' </summary>
        Public Overridable Sub SetDefaults(ByRef comDropDown1 As CustomControl.ComboBoxEx, ByRef comDropDown2 As CustomControl.ComboBoxEx, _
            ByRef txtDoubleVal1 As CustomControl.InputBox, ByRef txtStringVal1 As CustomControl.InputBox, _
            ByRef FlagsControl1 As CustomControl.FlagsControl)

        End Sub

        ''' <summary>
        ''' Only the form's direct children are hidden; controls inside a container keep their own
        ''' Visible setting but are not shown while their parent is hidden.
        ''' </summary>
        Public Overridable Sub InitSetupScreen(ByVal objForm As System.Windows.Forms.Form)
            ' Hide every control on the setup screen
            For Each objControl As System.Windows.Forms.Control In objForm.Controls
                objControl.Visible = False
            Next
        End Sub

        ''' <summary>
        ''' Keeps a reference to the shared cache instance, so this object and every other holder of
        ''' the same cInterface read and write one set of values.
        ''' </summary>
        Public Sub New(ByVal objrec As cInterface)
            m_objRec = objrec
        End Sub

        Public Property WantTestButton() As Boolean
            Get
                Return m_bWantTestButton
            End Get

            Set(ByVal value As Boolean)
                m_bWantTestButton = value
            End Set
        End Property

        Public Property TestButtonText() As String
            Get
                Return m_szTextButtonText
            End Get

            Set(ByVal value As String)
                m_szTextButtonText = value
            End Set
        End Property


        ''' <summary>
        ''' Returns a new list on each call, with items "COM: 1" to "COM: 20", each carrying its
        ''' port number as ItemData, so port 3 has ItemData 3.
        ''' </summary>
        Shared Function GetComPortArray() As ArrayList
            Dim arrReturn As New ArrayList
            Dim objComboItem As CustomControl.ComboBoxExItem

            Dim iLoop As Integer

            For iLoop = 1 To 20
                objComboItem = New CustomControl.ComboBoxExItem
                objComboItem.Item(1) = "COM: " & CStr(iLoop)
                objComboItem.ItemData = iLoop
                arrReturn.Add(objComboItem)
            Next

            Return arrReturn

        End Function

        ''' <summary>
        ''' Built fresh on each read; ItemData runs from 0 for "None" to 4 for "Space", in list
        ''' order.
        ''' </summary>
        Shared ReadOnly Property ParityArray() As ArrayList
            Get
                Dim arrReturn As New ArrayList

                arrReturn.Add(New CustomControl.ComboBoxExItem("None", 0))
                arrReturn.Add(New CustomControl.ComboBoxExItem("Odd", 1))
                arrReturn.Add(New CustomControl.ComboBoxExItem("Even", 2))
                arrReturn.Add(New CustomControl.ComboBoxExItem("Mark", 3))
                arrReturn.Add(New CustomControl.ComboBoxExItem("Space", 4))

                Return arrReturn
            End Get
        End Property

        ''' <summary>
        ''' ItemData is not always the displayed number: "1.5" is stored as 3 and "2" as 2, so code
        ''' that reads a saved value must map it back through this list instead of treating it as
        ''' the number shown.
        ''' </summary>
        Shared ReadOnly Property StopBitsArray() As ArrayList
            Get
                Dim arrReturn As New ArrayList

                arrReturn.Add(New CustomControl.ComboBoxExItem("1", 1))
                arrReturn.Add(New CustomControl.ComboBoxExItem("1.5", 3))
                arrReturn.Add(New CustomControl.ComboBoxExItem("2", 2))

                Return arrReturn
            End Get
        End Property

        ' For HandShake, set Combo Item Text to see clearer text in the form
        ReadOnly Property HandshakeArray() As ArrayList
            Get
                ' A new list on each read, with codes 0 to 3 in display order.
                Dim arrReturn As New ArrayList
                arrReturn.Add(New CustomControl.ComboBoxExItem("None", 0))
                arrReturn.Add(New CustomControl.ComboBoxExItem("XOnXOff", 1))
                arrReturn.Add(New CustomControl.ComboBoxExItem("RequestToSend", 2))
                arrReturn.Add(New CustomControl.ComboBoxExItem("RequestToSendXOnXOff", 3))

                Return arrReturn
            End Get
        End Property

        ''' <summary>
        ''' Display text and ItemData match, from 5 to 8, and the list is rebuilt on each read.
        ''' </summary>
        ReadOnly Property DataBitsArray() As ArrayList
            Get
                Dim arrReturn As New ArrayList
                arrReturn.Add(New CustomControl.ComboBoxExItem("5", 5))
                arrReturn.Add(New CustomControl.ComboBoxExItem("6", 6))
                arrReturn.Add(New CustomControl.ComboBoxExItem("7", 7))
                arrReturn.Add(New CustomControl.ComboBoxExItem("8", 8))

                Return arrReturn
            End Get
        End Property

        ''' <summary>
        ''' Nine rates from 1200 to 115200, each with ItemData equal to its displayed rate; the list
        ''' is built anew on each read, so changes made to a returned list are not kept.
        ''' </summary>
        ReadOnly Property BaudRateArray() As ArrayList
            Get
                Dim arrReturn As New ArrayList
                Dim objComboItem As CustomControl.ComboBoxExItem

                objComboItem = New CustomControl.ComboBoxExItem
                objComboItem.Item(1) = "1200"
                objComboItem.ItemData = 1200
                arrReturn.Add(objComboItem)

                objComboItem = New CustomControl.ComboBoxExItem
                objComboItem.Item(1) = "2400"
                objComboItem.ItemData = 2400
                arrReturn.Add(objComboItem)

                objComboItem = New CustomControl.ComboBoxExItem
                objComboItem.Item(1) = "4800"
                objComboItem.ItemData = 4800
                arrReturn.Add(objComboItem)

                objComboItem = New CustomControl.ComboBoxExItem
                objComboItem.Item(1) = "9600"
                objComboItem.ItemData = 9600
                arrReturn.Add(objComboItem)

                objComboItem = New CustomControl.ComboBoxExItem
                objComboItem.Item(1) = "14400"
                objComboItem.ItemData = 14400
                arrReturn.Add(objComboItem)

                objComboItem = New CustomControl.ComboBoxExItem
                objComboItem.Item(1) = "19200"
                objComboItem.ItemData = 19200
                arrReturn.Add(objComboItem)

                objComboItem = New CustomControl.ComboBoxExItem
                objComboItem.Item(1) = "38400"
                objComboItem.ItemData = 38400
                arrReturn.Add(objComboItem)

                objComboItem = New CustomControl.ComboBoxExItem()
                objComboItem.Item(1) = "57600"
                objComboItem.ItemData = 57600
                arrReturn.Add(objComboItem)

                objComboItem = New CustomControl.ComboBoxExItem()
                objComboItem.Item(1) = "115200"
                objComboItem.ItemData = 115200
                arrReturn.Add(objComboItem)

                Return arrReturn
            End Get
        End Property

        ''' <summary>
        ''' Built on each read from the sorted cache returned by GetAllIRCCacheSorted, after a
        ''' leading "None" item with ItemData 0; each entry shows its Description with EcrNo as
        ''' ItemData. When that cache is Nothing, only "None" is returned.
        ''' </summary>
        ReadOnly Property EcrArray() As ArrayList
            Get
                Dim arrData As New ArrayList
                Dim objIRCFile As New cIRCFile
                Dim objComboItem As CustomControl.ComboBoxExItem
                Dim SortedEcrList As SortedList
                Dim objECRRec As cECRRec

                SortedEcrList = objIRCFile.GetAllIRCCacheSorted()

                objComboItem = New CustomControl.ComboBoxExItem
                objComboItem.Item(1) = "None"
                objComboItem.ItemData = 0
                arrData.Add(objComboItem)

                If SortedEcrList IsNot Nothing Then

                    For Each entry As DictionaryEntry In SortedEcrList
                        objECRRec = CType(entry.Value, cECRRec)

                        objComboItem = New CustomControl.ComboBoxExItem
                        objComboItem.Item(1) = objECRRec.Description
                        objComboItem.ItemData = objECRRec.EcrNo
                        arrData.Add(objComboItem)
                    Next

                End If

                Return arrData
            End Get
        End Property

        ''' <summary>
        ''' Records one field definition under its position. The first definition for a position is
        ''' kept, and later calls with the same iPos are ignored without error, unlike AddRec, which
        ''' replaces. arrComboItems is stored as the list passed in, so it stays shared with the
        ''' caller.
        ''' </summary>
        Public Sub AddFieldDef(ByVal iPos As Integer, ByVal eFieldType As cBaseInterfaceRec.eNumFieldType, _
            ByVal szLabel As String, ByVal iScreenWidth As Integer, ByVal iMaxChars As Integer, _
            Optional ByVal bPassword As Boolean = False, Optional ByVal eControlType As cBaseInterfaceRec.eNumControlType = cBaseInterfaceRec.eNumControlType.eInputBox, _
            Optional ByVal arrComboItems As ArrayList = Nothing, Optional ByVal szDefaultVal As String = "")

            Dim objFieldDef As New cFieldDef

            objFieldDef.m_iPos = iPos
            objFieldDef.m_eFieldType = eFieldType
            objFieldDef.m_szLabel = szLabel
            objFieldDef.m_iScreenWidth = iScreenWidth
            objFieldDef.m_iMaxChars = iMaxChars
            objFieldDef.m_bPassword = bPassword
            objFieldDef.m_eControlType = eControlType
            objFieldDef.m_arrComboItems = arrComboItems
            objFieldDef.DefaultString = szDefaultVal

            If Not Me.m_arrFieldDefs.ContainsKey(iPos) Then
                Me.m_arrFieldDefs.Add(iPos, objFieldDef)
            End If

        End Sub

    End Class

    ''' <summary>
    ''' The shared cache for the type is looked up or created first, so every wrapper built for the
    ''' same type works on one cInterface. A type not listed below returns Nothing. Both tab payment
    ''' versions build the same class, and only one case passes szAppPath on.
    ''' </summary>
    Public Function GetInterFace(ByVal eType As eInterfaceType, ByVal szAppPath As String) As cBaseInterfaceRec
        ' This function has principally been made so that an instance of the
        ' cInterfaceClasses::cBaseInterface it to be accessed from it's 
        ' associated (user) interface. NB, if you're just sending/receiving 
        ' data between coms to the till, then you dont need this.

        Dim objFace As cInterface = FindCache(eType)
        Dim objRec As cBaseInterfaceRec = Nothing
        Select Case eType

            Case eInterfaceType.eMyCheck
                objRec = New cMyCheckInterface(objFace)
            Case eInterfaceType.eToggle
                objRec = New cToggleInterface(objFace)
            Case eInterfaceType.eLogicGroup
                objRec = New cLogicGroupInterface(objFace)
            Case eInterfaceType.eThankQ
                objRec = New cThankQInterface(objFace)
            Case eInterfaceType.eYOYO
                objRec = New cYOYOInterface(objFace)
            Case eInterfaceType.ePepper
                objRec = New cPepperInterface(objFace)
            Case eInterfaceType.eWebVouchers
                objRec = New cWebVouchersInterface_OLD(objFace)
            Case eInterfaceType.eTimeAttendance
                objRec = New cTimeAttendanceInterface(objFace)
            Case eInterfaceType.eTescoClubcard
                objRec = New cTescoCubcardInterface(objFace)
            Case eInterfaceType.eZapper
                objRec = New cZapperInterface(objFace, szAppPath)
            Case eInterfaceType.eLiveStore
                objRec = New cLiveStoreInterface(objFace)
            Case eInterfaceType.eTransactionXML
                objRec = New cTransactionXMLInterface(objFace)
            Case eInterfaceType.eGivex
                objRec = New cGivexInterface(objFace)
            Case eInterfaceType.eTimeServer
                objRec = New cTimeServerInterface(objFace)
            Case eInterfaceType.eNOIP
                objRec = New cNoIPInterface(objFace)
            Case eInterfaceType.eProxy
                objRec = New cProxyInterface(objFace)
            Case eInterfaceType.eEmail
                objRec = New ceMailInterface(objFace)
            Case eInterfaceType.eTableReservations
                objRec = New cTableResInterface(objFace)
            Case eInterfaceType.ePaydiantQRScan
                objRec = New cPaydiantQRScanInterface(objFace)
            Case eInterfaceType.eComoLoyalty
                objRec = New cComoInterface(objFace)
            Case eInterfaceType.eSMSService
                objRec = New cSMSInterface(objFace)
            Case eInterfaceType.eFishBowl
                objRec = New cFishBowlInterface(objFace)
            Case eInterfaceType.eFLYPay
                objRec = New cFLYPayInterface(objFace)
            Case eInterfaceType.ePassbook
                objRec = New cPassBookInterface(objFace)
            Case eInterfaceType.eAtreemo
                objRec = New cAtreeMoInterface(objFace)
            Case eInterfaceType.eWhiteOctober
                objRec = New cWhiteOctoberInterface(objFace)
            Case eInterfaceType.eRippleEffect
                objRec = New cRippleEffectInterface(objFace)
            Case eInterfaceType.e5Loyalty
                objRec = New c5LoyaltyInterface(objFace)
            Case eInterfaceType.eTableCodeInterface
                objRec = New cTableCodeInterface(objFace)
            Case eInterfaceType.eEagleEye
                objRec = New cEagleEyeInterface(objFace)
            Case eInterfaceType.eoldRooms
                objRec = New cOLDRoomsInterface(objFace)
            Case eInterfaceType.eTabPaymentsV1
                objRec = New cTabPaymentsInterface(objFace)
            Case eInterfaceType.eTabPaymentsV2
                objRec = New cTabPaymentsInterface(objFace)
            Case eInterfaceType.eEPoSManager
                objRec = New cPelviVioInterface(objFace)
            Case eInterfaceType.eLoke
                objRec = New cLokeInterface(objFace)
            Case eInterfaceType.eAcrelecKiosk
                objRec = New cAcrelecKioskInterface(objFace)
            Case eInterfaceType.ePaymentSenseCloud
                objRec = New cPaymentSenseCloud(objFace)
            Case eInterfaceType.eSteltronic
                objRec = New cSteltronicInterface(objFace)
            Case eInterfaceType.eHuggg
                objRec = New cHugggInterface(objFace)
            Case eInterfaceType.eSagePay
                objRec = New cSagePayInterface(objFace)
            Case eInterfaceType.eGenericKiosk
                objRec = New cGenericKioskInterface(objFace)
            Case eInterfaceType.iCoupon
                objRec = New ciCouponInterface(objFace)
            Case eInterfaceType.eSodaVouchers
                objRec = New cSodaVouchersInterface(objFace)
            Case eInterfaceType.eMenuManager
                objRec = New cMenuManagerInterface(objFace)
            Case eInterfaceType.eAdyen
                objRec = New cAdyen(objFace)
            Case eInterfaceType.eViva
                objRec = New cVivaInterface(objFace)
            Case eInterfaceType.ePlaytechNeon
                objRec = New cPlaytechNeonInterface(objFace)
            Case eInterfaceType.eGammaGiftCard
                objRec = New cGammaInterface(objFace)
            Case eInterfaceType.eAcrelecArise
                objRec = New cAcrelecAriseInterface(objFace)
            Case eInterfaceType.eGuestPay
                objRec = New cGuestPayInterface(objFace)
            Case eInterfaceType.eDrinkExchange
                objRec = New cDrinkExchangeInterface(objFace)
            Case eInterfaceType.eRetailForceFiscalisation
                objRec = New cRetailForceInterface(objFace)
            Case eInterfaceType.eGuestVoucherInterface
                objRec = New cGuestVoucherInterface(objFace)
            Case eInterfaceType.eKitchenBrains
                objRec = New cKitchenBrainsInterface(objFace)
            Case eInterfaceType.eOrderGenie
                objRec = New cOrderGenie(objFace)
        End Select

        Return objRec

    End Function

    ''' <summary>
    ''' The first lookup runs without the lock. On a miss it is repeated under m_objCacheLock, so
    ''' two callers racing to create the same type end up with one instance. An exception inside the
    ''' lock is swallowed, in which case Nothing is returned.
    ''' </summary>
    Public Function FindCache(ByVal eType As eInterfaceType) As cInterface
        ' Return the ONE instance of an interface in our cache (creating if need be).

        Dim objData As cInterface = Nothing

        ' Loads the whole table on first use; after that, a type with no rows still has no entry
        ' until the block below creates one.
        If m_Cache Is Nothing Then
            Cache()
        End If

        If m_Cache IsNot Nothing AndAlso m_Cache.ContainsKey(eType) Then
            objData = CType(m_Cache.Item(eType), cInterface)
        End If

        If objData Is Nothing Then

            ' Create an instance of the Interface class...
            SyncLock (m_objCacheLock)

                Try

                    ' An instance cached for this type by another caller in the meantime is
                    ' shared; otherwise a new empty instance replaces any empty entry.
                    If m_Cache.ContainsKey(eType) Then
                        objData = CType(m_Cache.Item(eType), cInterface)
                    End If

                    If objData Is Nothing Then
                        ' Clears a key that maps to Nothing before the Add, since Hashtable.Add
                        ' raises an exception whenever the key exists, even with a Nothing value.
                        m_Cache.Remove(eType)
                        objData = New cInterface
                        objData.m_eType = eType
                        m_Cache.Add(eType, objData)
                    End If
                Catch ex As Exception

                End Try

            End SyncLock
        End If

        Return objData
    End Function

    ''' <summary>
    ''' Rebuilds the cache from scratch. Clearing the existing entries means cInterface instances
    ''' already handed out by FindCache are no longer in the cache: later calls build new ones,
    ''' while holders of the old instances keep working on their own values. Each row found is
    ''' passed to UpdateCache, which reads the columns of the current row.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If

        ' Read the entire file into memory as 'linked' records
        ' NB Go through 'cRecordset' to do this, DO NOT call cLinkedRecordset::Move...' functions!
        If Me.Find("", True) Then
            While Not EOF
                UpdateCache()
                MoveNext()
            End While
        End If

        ' Runs whether or not Find returned any rows.
        Close()
    End Sub

    ''' <summary>
    ''' Adds the recordset's current row to the cache. The RecordType column picks the cInterface
    ''' for its type or creates one, and FieldNo with ItemValue becomes a cInterfacesRec added
    ''' through AddRec, so a repeated field number for the same type replaces the earlier value.
    ''' Cache calls this once per row; it only reads the current position and does not move it.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        ' Somehow, something has now been added to my database (that has yet to appear in my cache of records)
        ' Lets add it here.

        ' This recordset should contain a 'fields' and 'records'
        SyncLock (m_objCacheLock)

            Dim eType As eInterfaceType = CType(IntValue("RecordType"), eInterfaceType)
            Dim objData As cInterface

            If m_Cache Is Nothing Then
                m_Cache = New Hashtable
            End If

            If m_Cache IsNot Nothing Then
                If m_Cache.ContainsKey(eType) Then
                    objData = CType(m_Cache.Item(eType), cInterface)
                Else
                    objData = New cInterface
                    objData.m_eType = eType
                    m_Cache.Add(eType, objData)
                End If

                Dim objRec As New cInterfacesRec
                objRec.m_szData = StringValue("ItemValue")
                ' FieldNo is read as a Long and narrowed with CInt, which raises an overflow
                ' exception for a value outside Integer range.
                objRec.m_iFieldNo = CInt(Me.LongValue("FieldNo"))

                objData.AddRec(objRec)
            End If
        End SyncLock
    End Sub

End Class
